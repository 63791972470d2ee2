/*
 * Reads RFC 822 style message headers from a byte buffer, models mail accounts and their XML form,
 * and writes or reads back a mail backup that pairs an XML index with per-message body entries.
 * MailBackupWriter drives a MailContentDescription to build the index and hands it, with each
 * message body, to an IMailBackupContentWriter: either a single compressed archive or a plain
 * folder tree. MailBackupReader extracts that index from the archive to a temporary file. It then
 * walks it account by account and message by message through MailContentDescription. CAccountMng
 * holds a de-duplicated account list with XML load and save, and DomainInfo groups accounts by
 * domain.
 */
using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Xml.XPath;
using System.Security.Cryptography;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.Serialization.Formatters.Binary;

using ForeignMigratorCore.Logger;

using psacontentfile;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;


namespace MailMsgMigrMng
{
    /// <summary>
    /// Random-access reader over a raw message buffer; header lookups always rescan from the start
    /// of the buffer and restore the caller's read position afterwards.
    /// </summary>
    public class CRfc822Reader
    {
        /// <summary>
        /// CR LF pair used both to find line ends and to re-append them to returned lines.
        /// </summary>
        static byte[] clrf = { (byte)'\r', (byte)'\n' };

        byte[] m_body;
        /// <summary>
        /// Current read offset into m_body; -1 means no read is in progress, and reads past the
        /// last CR LF leave it at or beyond the buffer length.
        /// </summary>
        int m_bodyPosition;
        /// <summary>
        /// Nesting depth of BeginRead calls; each must be balanced by EndRead with the value its
        /// BeginRead returned.
        /// </summary>
        int m_readCounter;

        public CRfc822Reader(byte[] body)
        {
            if (body == null)
            {
                throw new ArgumentNullException("body");
            }
            m_body         = body;
            // Start outside any read so CheckValidRead rejects Eof, Bof and line reads until
            // BeginRead is called.
            m_bodyPosition = -1;
            m_readCounter  = 0;
        }
        /// <summary>
        /// Guards every position-based operation: both a valid offset and an open BeginRead are
        /// required.
        /// </summary>
        protected void CheckValidRead()
        {
            if (m_bodyPosition < 0 || m_readCounter <= 0)
            {
                throw new Exception("Call BeginRead first!");
            }
        }
        public String Date
        {
            get
            {
                return GetHeaderValue("Date");
            }
        }
        /// <summary>
        /// Returns null only when no Date header exists; a present but unparseable value makes
        /// ParseDate throw.
        /// </summary>
        public DateTime? DateAsDateTime
        {
            get
            {
                string val = GetHeaderValue("Date");
                if (String.Empty == val)
                {
                    return null;
                }
                return ParseDate(val);
            }
        }
        public String From
        {
            get
            {
                return GetHeaderValue("From");
            }
        }
        public List<String> Received
        {
            get
            {
                return GetHeaderValues("Received");
            }
        }
        /// <summary>
        /// Takes the text after the last ';' of each Received header, so "from a by b; &lt;date
        /// text&gt;" yields "&lt;date text&gt;"; headers without ';' are skipped, so this list can
        /// be shorter than Received.
        /// </summary>
        public List<String> ReceivedDate
        {
            get
            {
                List<String> retval = new List<String>();
                List<String> receives = GetHeaderValues("Received");
                foreach (String receive in receives)
                {
                    int pos = receive.LastIndexOf(';');
                    if (-1 != pos)
                    {
                        retval.Add(receive.Substring(pos + 1).Trim());
                    }
                }
                return retval;
            }
        }
        /// <summary>
        /// Any entry that ParseDate cannot handle aborts the whole list with an exception.
        /// </summary>
        public List<DateTime> ReceivedDateAsDateTime
        {
            get
            {
                List<DateTime> retval = new List<DateTime>();
                List<String> receivedDate = this.ReceivedDate;
                foreach(String dateString in receivedDate)
                {
                    retval.Add(ParseDate(dateString));
                }
                return retval;
            }
        }
        public String Subject
        {
            get
            {
                return GetHeaderValue("Subject");
            }
        }
        /// <summary>
        /// Saves the current offset and rewinds to 0, so nested lookups such as GetHeaderValues
        /// start at the buffer's beginning. For example, with position 120 and counter 1, this
        /// returns 120 and leaves position 0 and counter 2.
        /// </summary>
        public int BeginRead()
        {
            int retval = m_bodyPosition;
            m_bodyPosition = 0;
            m_readCounter++;
            return retval;
        }
        /// <summary>
        /// Restores the offset saved by the matching BeginRead; passing the value returned at depth
        /// one sets it back to -1 and ends reading.
        /// </summary>
        public void EndRead(int SaveContext)
        {
            if (m_readCounter <= 0)
            {
                throw new Exception("BeginRead EndRead must be equal!");
            }
            m_bodyPosition = SaveContext;
            m_readCounter--;
        }
        public bool Eof()
        {
            CheckValidRead();
            return m_bodyPosition >= m_body.Length;
        }
        public bool Bof()
        {
            CheckValidRead();
            return m_bodyPosition <= 0;
        }
        /// <summary>
        /// Consumes leading blank lines, peeking first so the first non-blank header line is left
        /// unread.
        /// </summary>
        protected void SkipEmptyHeaderStrings()
        {
            while (!Eof() && ReadHeaderLine(true) == String.Empty)
            {
                /*Skip*/ReadHeaderLine(false);
            }
        }
        protected String GetHeaderValue(String name)
        {
            List<String> headerValues = GetHeaderValues(name);
            if (headerValues.Count == 0)
            {
                return String.Empty;
            }
            return headerValues[0];
        }
        /// <summary>
        /// Collects the values of every header line whose text starts with "name:", in order,
        /// scanning only the header block up to the first blank line. Matching is case-sensitive
        /// and the value keeps any unfolded continuation text.
        /// </summary>
        protected List<String> GetHeaderValues(String name)
        {
            List<string> retval = new List<string>();
            string prefix       = name + ":";

            // The try/finally guarantees EndRead runs, so a throw during the scan still restores
            // the caller's position and depth.
            int sContext = BeginRead();
            try 
            {
                SkipEmptyHeaderStrings();

                while (!Eof())
                {
                    string val = ReadHeaderLine(false);

                    if (val.StartsWith(prefix))
                    {
                        retval.Add(val.Substring(prefix.Length).TrimStart());
                    }
                    else if (val == String.Empty)
                    {
                        // A blank line ends the header block; body lines are never examined.
                        break;
                    }
                }
            }
            finally 
            {   
                EndRead(sContext);
            }
            return retval;
        }

        /// <summary>
        /// Returns the bytes from the current position up to the next CR LF, or null at Eof.
        /// CheckEndPoint doubles a leading '.', SkipCLRF drops the line ending, and Peek leaves the
        /// position unchanged. Example: ".ab" followed by CR LF, with CheckEndPoint true and
        /// SkipCLRF false, gives readCount 2+1+2 = 5 and the bytes "..ab" CR LF.
        /// </summary>
        public Byte[] ReadByteLine(Boolean CheckEndPoint, Boolean SkipCLRF, Boolean Peek)
        {
            Byte[] retval = null;

            CheckValidRead();
            if (!Eof())
            {
                int bodyPos = m_bodyPosition;
                int pos = bodyPos;
                // Stops one byte short of the end so the pos+1 lookahead stays in range.
                for (; pos < m_body.Length - 1; pos++)
                {
                    if (m_body[pos] == clrf[0] && m_body[pos + 1] == clrf[1])
                    {
                        break;
                    }
                }
                if (!Peek)
                {
                    // Moves past the CR LF so the next call starts on the following line.
                    m_bodyPosition = pos + 2;
                }
                int readCount      = pos - bodyPos;
                if (CheckEndPoint && m_body[bodyPos] == (byte)'.')
                {
                    readCount++;
                }
                if (!SkipCLRF)
                {
                    readCount += 2;
                }
                retval = new byte[readCount];

                // With the extra '.', the copied line is shifted one byte right to leave room for
                // it at index 0.
                if (CheckEndPoint && m_body[bodyPos] == (byte)'.')
                {
                    Array.Copy(m_body, bodyPos, retval, 1, pos - bodyPos);
                    retval[0] = (byte)'.';
                }
                else
                {	
                    Array.Copy(m_body, bodyPos, retval, 0, pos - bodyPos);
                }
                if (!SkipCLRF)
                {
                    Array.Copy(clrf, 0, retval, retval.Length - clrf.Length, clrf.Length);
                }
            }
            return retval;
        }
        /// <summary>
        /// Reads one logical header line and joins any following lines that begin with space or
        /// tab. Example: "Subject: a" CR LF " b" CR LF gives "Subject: a" CR LF " b"; inner line
        /// breaks are kept and only the ends are trimmed. Peek restores the start position.
        /// </summary>
        protected String ReadHeaderLine(Boolean Peek)
        {
            String retStr;
            Byte[] lineBytes;
            String lineStr;
            int bodyPos = m_bodyPosition;
            try 
            {
                lineBytes = ReadByteLine(false, false, false);
                if (lineBytes == null)
                {
                    return String.Empty;
                }
                retStr = Encoding.ASCII.GetString(lineBytes);
                // A whitespace-only line is the header/body separator and is reported as an empty
                // string.
                if (String.Empty == retStr.Trim())
                {
                    return String.Empty;
                }
                while ((lineBytes = ReadByteLine(false, false, true)) != null)
                {
                    lineStr = Encoding.ASCII.GetString(lineBytes);
                    // A continuation line must start with space or tab and must not be blank;
                    // otherwise it stays unread for the next call.
                    if (lineStr.IndexOfAny(new char[] { ' ', '\t' }) != 0 || String.Empty == lineStr.Trim())
                    {
                        break;
                    }
                    retStr += lineStr;
                    // The continuation line was only peeked above, so it is consumed here after
                    // being appended.
                    ReadByteLine(false, false, false);
                }
                retStr = retStr.Trim();
            }
            finally 
            {
                // Done in finally so a peek rewinds even if a read throws.
                if (Peek)
                {
                    m_bodyPosition = bodyPos;
                }
            }
            return retStr;
        }

        /// <summary>
        /// Tries DateTime.Parse first; on FormatException it strips a trailing
        /// whitespace-plus-parenthesised-letters suffix and retries.
        /// </summary>
        public DateTime ParseDate(String dateString)
        { 
            try
            {
                return DateTime.Parse(dateString);
            }
            catch(FormatException)
            {
                //Some messages contains incorrect dates like '24 Nov 2004 17:55:16 +0000 (GMT)'
                //which cannot be parsed by dotnet
                System.Text.RegularExpressions.Regex regex = new System.Text.RegularExpressions.Regex(@"\s+\([A-Za-z]+\)$");
                string dateString2 = regex.Replace(dateString, String.Empty);
                DateTime date;
                // The retry runs only if the regex actually removed text; otherwise, or if the
                // retry also fails, the original FormatException is rethrown.
                if(dateString2.Length != dateString.Length && DateTime.TryParse(dateString2, out date))
                    return date;

                throw;
            }
        }
    }

    /// <summary>
    /// Mail account with user name, password, optional explicit domain and optional stored domain.
    /// The stored domain replaces the real one in dump paths and in the written Domain attribute
    /// when requested.
    /// </summary>
    public class CMailAccount
	{
		public const string Node_Account          = "Account";
        public const string Node_Accounts         = "Accounts";
		public const string Attribute_Account_Name = "Name";
		public const string Attribute_Account_Pwd  = "Pwd";        
        public const string Attribute_Domain       = "Domain";
        public const string Attribute_StoredDomain = "StoredDomain";
		
		private String   m_userName;
		private String   m_userPassword;
        private String   m_domain;
        private String   m_StoredDomainName;

        public static Boolean IsMailAccountNode(XmlReader XmlReader)
        {
            if(XmlReader == null)
                throw new ArgumentNullException("XmlReader");

            return (XmlReader.NodeType == XmlNodeType.Element && XmlReader.Name == Node_Account);
        }
        /// <summary>
        /// Builds an account from the Name, Pwd, Domain and StoredDomain attributes of the current
        /// Account element, or returns null if the reader is elsewhere. A missing Name or Pwd
        /// attribute makes the constructor throw.
        /// </summary>
        public static CMailAccount ReadMailAccount(XmlReader XmlReader)
        {
            if(IsMailAccountNode(XmlReader))
            {
                CMailAccount retval = new CMailAccount(
                    XmlReader.GetAttribute(Attribute_Account_Name),
                    XmlReader.GetAttribute(Attribute_Account_Pwd),
                    XmlReader.GetAttribute(Attribute_Domain));

                // An empty or absent StoredDomain leaves the field null, so StoredDomainName falls
                // back to DomainName.
                string storedDomainName = XmlReader.GetAttribute(Attribute_StoredDomain);
                if (!string.IsNullOrEmpty(storedDomainName)) 
                {
                    //Reassign only if storedDomainName is set
                    retval.m_StoredDomainName = storedDomainName;
                }
                return retval;
            }
            return null;
        }
        public static void WriteMailAccount(CMailAccount mailAccount, XmlWriter xmlWriter, Boolean EndElement)
        {
            WriteMailAccount(mailAccount, xmlWriter, EndElement, false, false);
        }
        /// <summary>
        /// Writes an Account start element with attributes. With useStorageName the stored domain
        /// is written as Domain and the real domain is dropped; otherwise both go out as
        /// StoredDomain and Domain. EndElement false leaves the element open so child elements can
        /// follow.
        /// </summary>
        public static void WriteMailAccount(CMailAccount mailAccount, XmlWriter xmlWriter, Boolean EndElement, Boolean useStorageName, Boolean hidePassword)
        {
            if(mailAccount == null)
                throw new ArgumentNullException("mailAccount");

            if(xmlWriter == null)
                throw new ArgumentNullException("xmlWriter");

            xmlWriter.WriteStartElement(Node_Account);
            xmlWriter.WriteAttributeString(Attribute_Account_Name, mailAccount.UserName);
            // With hidePassword the Pwd attribute is still written, but empty, so ReadMailAccount
            // can read it back without the constructor throwing.
            String pwd = hidePassword? String.Empty: mailAccount.UserPassword;
            xmlWriter.WriteAttributeString(Attribute_Account_Pwd,  pwd);
            
            bool savedAsStorageName = false;
            //Store the domain name
            if(!String.IsNullOrEmpty(mailAccount.m_StoredDomainName))
            {//Save stored domain name
                if(useStorageName)
                {
                    xmlWriter.WriteAttributeString(Attribute_Domain, mailAccount.m_StoredDomainName);
                    savedAsStorageName = true;
                }
                else
                    xmlWriter.WriteAttributeString(Attribute_StoredDomain, mailAccount.m_StoredDomainName);
            }
            //Save real domain name
            if(!savedAsStorageName && !String.IsNullOrEmpty(mailAccount.m_domain))
            {//Save real domain name
                xmlWriter.WriteAttributeString(Attribute_Domain, mailAccount.m_domain);
            }

            if(EndElement)
                xmlWriter.WriteEndElement();
        }
		/// <summary>
		/// Name and password must be non-null; Domain may be null or empty, in which case the
		/// domain is taken from the user name.
		/// </summary>
		public CMailAccount(String UserName, String UserPassword, String Domain)
		{
			if(UserName == null)
				throw new ArgumentNullException("UserName");
			if(UserPassword == null)
				throw new ArgumentNullException("UserPassword");
			m_userName     = UserName;
			m_userPassword = UserPassword;
            m_domain       = Domain;
		}
        /// <summary>
        /// If "address" contain illegal email address symbols, replace it with the right address
        /// </summary>
        /// <param name="address"></param>
        public static String CheckEmail(String address)
        {
            if(address == null)
                return address;

            // Keeps the text between the first '<' and the next '>', then cuts at the first ';'
            // and trims. For example, "Name <a@b>; c" becomes "a@b", and "a@b; c@d" becomes "a@b".
            int pos  = address.IndexOf('<');
            if(pos >= 0)
            {
                int pos1 = address.IndexOf('>', pos);
                if(pos1 > pos)
                {
                    address = address.Substring(pos + 1, pos1 - pos - 1);
                }
            }
            pos  = address.IndexOf(';');
            if(pos >= 0)
            {
                address = address.Substring(0, pos);
            }
            address  = address.Trim();
            return address;
        }
        public String UserName
		{
			get
			{
				return m_userName;
			}
			set
			{
				m_userName = value;
			}
		}
		public String UserPassword
		{
			get
			{
				return m_userPassword;
			}
			set
			{
				m_userPassword = value;
			}
		}
		public String DisplayName
		{
			get
			{
				return this.UserNameWithDomain;
			}
		}
        public String StoredDomainName
        {
            get
            {
                if(m_StoredDomainName != null && m_StoredDomainName != String.Empty)
                    return m_StoredDomainName;
                else
                    return DomainName;
            }
        }
        #region Splitting
        /// <summary>
        /// Split 'uName' into UserName and DomainName components
        /// </summary>
        /// <param name="uName"></param>
        /// <param name="UserName"></param>
        /// <param name="DomainName"></param>
        public static void SplitMailAccount(String uName, out String UserName, out String DomainName)
        {
            // Splits at the first '@': "u@d" gives "u" and "d", "a@b@c" gives "a" and "b@c", and a
            // name without '@' gives itself with an empty domain.
            int sPos = uName.IndexOf("@");
            if (sPos < 0)
            {
                DomainName = String.Empty;
                UserName = uName;
                return;
            }
            DomainName = uName.Substring(sPos + 1, uName.Length - sPos - 1);
            UserName = uName.Substring(0, sPos);
        }

        private void splitMailAccount(out String UserName, out String DomainName)
        {
            SplitMailAccount(m_userName, out UserName, out DomainName);
        }
        /// <summary>
        /// Returns the explicit domain if set, otherwise the part after '@' in the user name,
        /// otherwise an empty string.
        /// </summary>
        public String DomainName
		{
			get
			{
                if(m_domain != null && m_domain != String.Empty)
                    return m_domain;
                else
                {
                    String UserName;
                    String DomainName;
                    
                    splitMailAccount(out UserName, out DomainName);
                    return DomainName;
                }
			}
            // Renames the domain while keeping both stores consistent. Example: user "u@old", no
            // explicit domain, set to "new". The old value is "old", the user name's suffix
            // matches it, so the user name becomes "u@new". DomainName then already equals "new",
            // and m_domain stays unset.
            set
            {
                String domainNameOld = this.DomainName.ToLower();
                if(m_domain != null && m_domain != String.Empty)
                    m_domain = value;

                String UserName;
                String DomainName;

                splitMailAccount(out UserName, out DomainName);
                if(DomainName != String.Empty && DomainName.ToLower() == domainNameOld) 
                    m_userName = UserName + "@" + value;
                
                // Sets the explicit domain only when the user-name rewrite did not already produce
                // the new value; the check ignores case.
                if(this.DomainName.ToLower() != value.ToLower())
                    m_domain = value;
            }
		}
		public String UserNameWithoutDomain
		{
			get
			{
				String UserName;
				String DomainName;

				splitMailAccount(out UserName, out DomainName);
				return UserName;
			}
		}
		public String UserNameWithDomain
		{
			get
			{
                if (m_userName.IndexOf('@') < 0 && this.DomainName != String.Empty)
                {
                    return m_userName + '@' + this.DomainName;
                }
                return m_userName;
            }
		}
        /// <summary>
        /// The dump folder name used by MailBackupWriter: the user part joined with the stored
        /// domain when one is set.
        /// </summary>
        public String StoredUserNameWithDomain
        {
            get
            {
                if(String.IsNullOrEmpty(m_StoredDomainName)) { return UserNameWithDomain;}
                else {return this.UserNameWithoutDomain + '@' + m_StoredDomainName;}
            }
        }
        #endregion
        /// <summary>
        /// Two accounts are equal when their explicit domains match ignoring case, or are both
        /// null, and their user names match ignoring case. A null domain never equals a non-null
        /// one, even an empty one, and the derived DomainName is not consulted.
        /// </summary>
        public override Boolean Equals(Object obj)
        { 
            CMailAccount mailAccount = obj as CMailAccount;
            if (mailAccount != null)
            {
                if (m_domain != null && mailAccount.m_domain != null) {
                    if (m_domain.ToLower() != mailAccount.m_domain.ToLower()) {
                        return false;
                    }
                }
                else if (m_domain != mailAccount.m_domain) {
                    return false;
                }
                return (mailAccount.UserName.ToLower() == this.UserName.ToLower());
            }
            return false;
        } 
        public override int GetHashCode()
        {
            return this.UserNameWithDomain.GetHashCode();
        }
    }

    /// <summary>
    /// Orders accounts by derived domain and then by user name, both with String.CompareTo; both
    /// arguments must be CMailAccount or the casts throw.
    /// </summary>
    public class CMailAccountComparer : IComparer
    {
        #region IComparer Members
        public int Compare(object x, object y)
        {
            String xDomain = ((CMailAccount)x).DomainName;
            String yDomain = ((CMailAccount)y).DomainName;
            int retval = xDomain.CompareTo(yDomain);
            if (retval == 0)
            {
                String xUserName = ((CMailAccount)x).UserName;
                String yUserName = ((CMailAccount)y).UserName;
                retval     = xUserName.CompareTo(yUserName);
            }
            return retval;
        }
        #endregion
    }

    public class CAccountMng
	{
		/// <summary>
		/// Created on first Add; null stands for an empty list, which Count and Remove both handle.
		/// </summary>
		ArrayList m_list;		
		public CAccountMng()
		{
		}
		public int Count
		{
			get
			{
				if(m_list == null)
					return 0;
				return m_list.Count;
			}
		}
        public CMailAccount this[int Index]
        { 
            get
            {
                return (CMailAccount)m_list[Index];
            }
        }
		public void Add(CMailAccount MailAccount)
		{
			if(MailAccount == null)
				throw new ArgumentNullException(" MailAccount");
			if(m_list == null)
				m_list = new ArrayList();
			// IndexOf uses CMailAccount.Equals, so an account matching an existing one by domain
			// and user name, ignoring case, is not added twice.
			if(m_list.IndexOf(MailAccount) < 0)
				m_list.Add(MailAccount);
		}
		public CMailAccount Add(String UserName, String UserPassword, String Domain)
		{
			CMailAccount mailAccount = new CMailAccount(UserName, UserPassword, Domain);
			Add(mailAccount);
            return mailAccount;
        }
		public void Remove(CMailAccount MailAccount)
		{
			if(m_list != null)
				m_list.Remove(MailAccount);
		}
        public void Clear()
        {
            // Drops the list entirely, returning to the lazily created empty state.
            m_list = null;
        }
		public void LoadFrom(String XmlCommand)
		{
			if(XmlCommand == null)
				throw new ArgumentNullException("XmlCommand");

            StringReader stringReader = new StringReader(XmlCommand);
            XmlTextReader xmlReader = new XmlTextReader(stringReader);
            // No resolver, so DTDs or external entities in the input are not fetched.
            xmlReader.XmlResolver = null;
            LoadFrom(xmlReader);
		}
        public void LoadFrom(XmlTextReader reader)
        {
            if (reader == null)
                throw new ArgumentNullException("reader");

            while (reader.Read())
            {
                // Adds every Account element at any depth in the document, not only direct
                // children of Accounts.
                if (CMailAccount.IsMailAccountNode(reader))
                {
                    Add(CMailAccount.ReadMailAccount(reader));
                }
            }
        }
		/// <summary>
		/// Writes the accounts inside an Accounts element using the default overload, so real
		/// passwords and any StoredDomain attribute are included.
		/// </summary>
		public void SaveToXml(XmlWriter writer)
		{
            if (writer == null)
                throw new ArgumentNullException("writer");
            
            writer.WriteStartElement(CMailAccount.Node_Accounts);
			for(int nIndex = 0; nIndex < Count; nIndex ++)
				CMailAccount.WriteMailAccount(this[nIndex], writer, true);

            writer.WriteEndElement();
		}

        /// <summary>
        /// No WriteStartDocument call, so the result is a bare Accounts fragment without an XML
        /// declaration.
        /// </summary>
        public String SaveToString()
        {
            StringWriter stringWriter = new StringWriter();
            XmlTextWriter  xmlWriter    = new XmlTextWriter(stringWriter);
            SaveToXml(xmlWriter);
            xmlWriter.Flush();
            xmlWriter.Close();
            return stringWriter.ToString();
        }
        public void Sort()
        {
            if(m_list != null)
                m_list.Sort(new CMailAccountComparer());
        }
        /// <summary>
        /// Groups accounts by derived domain, ignoring case. Each group keeps the spelling of its
        /// first account, and accounts without a domain share the empty-string group. Result order
        /// follows the Hashtable, not the list.
        /// </summary>
        public DomainInfo [] GetDomainList()
        {
            Hashtable hashtable = new Hashtable();
            for (int nIndex = 0; nIndex < Count; nIndex++)//For each account
            {
               String DomainName = this[nIndex].DomainName;
               DomainInfo domainInfo = null;
               if (!hashtable.ContainsKey(DomainName.ToLower()))
               {
                   domainInfo = new DomainInfo(DomainName);
                   hashtable.Add(DomainName.ToLower(), domainInfo);
               }
               else
                   domainInfo = (DomainInfo)hashtable[DomainName.ToLower()];

               domainInfo.AddAccount(this[nIndex]); 
            }
            // Sized from the Hashtable count, so there is one entry per distinct lower-cased
            // domain.
            DomainInfo[] retval = new DomainInfo[hashtable.Count];
            hashtable.Values.CopyTo(retval, 0);
            return retval;
        }

        /// <summary>
        /// Emits one domain element with name and account count per group and returns the number of
        /// groups written.
        /// </summary>
        public int WriteDomainInfo(XmlWriter writer)
        { 
            if (writer == null)
                throw new ArgumentNullException("writer");
            DomainInfo[] domainInfo = GetDomainList();
            for (int nIndex = 0; nIndex < domainInfo.Length; nIndex ++)
            {
                writer.WriteStartElement("domain");
                writer.WriteAttributeString("name", domainInfo[nIndex].DomainName);
                writer.WriteAttributeString("count", domainInfo[nIndex].Count.ToString());
                writer.WriteEndElement();
            }
            return domainInfo.Length;
        }
        /// <summary>
        /// Remove duplication in the mail accounts
        /// </summary>
        public void KillDuplicates()
        {
            // Compares each account with every later one, so the work grows with the square of the
            // count.
            for (int nIndex = 0; nIndex < Count; nIndex++)
            {
                int nIndex1 = nIndex + 1;
                // Count is re-read on every pass, and the inner index advances only when nothing
                // was removed, because a removal shortens the list.
                while (nIndex1 < Count)
                {
                    if (this[nIndex1].Equals(this[nIndex]))
                    {
                        Remove(this[nIndex1]);
                    }
                    else 
                    {
                        nIndex1++;
                    }
                }
            }
        }

        /// <summary>
        /// Finds an account by case-insensitive user name and derived domain. A null DomainName is
        /// taken from the '@' part of UserName.
        /// </summary>
        public CMailAccount Find(String UserName, String DomainName)
        {
            if (UserName == null)
            {
                throw new ArgumentNullException("UserName");
            }
            // If no domain is given and UserName has no '@', DomainName stays null and no account
            // can match, so the result is null.
            if (DomainName == null)
            {
                String un, dn;
                CMailAccount.SplitMailAccount(UserName, out un, out dn);
                if (dn != null && dn != String.Empty)
                {
                    DomainName = dn;
                }
            }
            for (int nIndex = 0; nIndex < Count; nIndex++)
            {
                // The whole UserName argument is compared, so "u@d" matches only accounts whose
                // stored UserName is "u@d", not "u" with domain "d".
                if(this[nIndex].UserName.ToLower() == UserName.ToLower())
                {
                   if (DomainName != null && this[nIndex].DomainName.ToLower() == DomainName.ToLower()) 
                   {// The accounts are same
                       return this[nIndex];
                   }
                }
            }
            return null;
            
        }
    }

    /// <summary>
    /// A domain name with the distinct accounts that belong to it, as built by
    /// CAccountMng.GetDomainList.
    /// </summary>
    public class DomainInfo
    {
        private String     m_domain;//Domain name
        private ArrayList  m_accounts;
        public DomainInfo(String DomainName)
        {
            m_domain = DomainName;
        }
        /// <summary>
        /// Creates the list lazily and skips accounts equal, by CMailAccount.Equals, to one already
        /// held.
        /// </summary>
        public void AddAccount(CMailAccount MailAccount)
        {
            if (m_accounts == null)
            {
                m_accounts = new ArrayList();
            }
            if (m_accounts.IndexOf(MailAccount) < 0)
            {
                m_accounts.Add(MailAccount);
            }
        }
        public String DomainName
        {
            get
            {
                return m_domain;
            }
        }
        public int Count
        {
            get
            {
                if (m_accounts == null)
                {
                    return 0;
                }
                return m_accounts.Count;
            }
        }
        public CMailAccount this[int Index]
        {
            get
            {
                return (CMailAccount)m_accounts[Index];
            }
        }
    }

    abstract class MailBackup 
    {
        #region public static bool CanProcessAccount(CMailAccount mailAccount)
        /// <summary>
        /// Rejects accounts of one hard-coded domain, compared ignoring case; every other domain,
        /// including an empty one, is accepted.
        /// </summary>
        public static bool CanProcessAccount(CMailAccount mailAccount) {
            if (string.Compare(mailAccount.DomainName, "merakdemo.com", true) == 0) {
                return false;
            }
            return true;
        }
        #endregion
    }

    /// <summary>
    /// Reads a backup archive. Call BeginRestore, then NextAccount and, for each account,
    /// NextMessage until it returns null, then EndRestore. Message bodies are fetched per message
    /// with the Save or Get methods.
    /// </summary>
    public class MailBackupReader {
        private MailContentDescription m_contentDescription;
        /// <summary>
        /// Archive handle shared with m_contentDescription for per-message streams; closed only by
        /// EndRestore.
        /// </summary>
        private readonly PSAUnZipper m_archive;
        private string m_configFileName;

        #region public MailBackupReader(string dumpFile)
        public MailBackupReader(string dumpFile) 
        {
            Logger.Debug(String.Format("Opening dump file {0}", dumpFile));
            m_archive = new PSAUnZipper();
            m_archive.open(dumpFile);
		
            m_contentDescription = new MailContentDescription();
            
            // GetTempFileName creates an empty file now; it is filled by BeginRestore and deleted
            // by EndRestore.
            m_configFileName = System.IO.Path.GetTempFileName();
	    }

        #endregion
        /// <summary>
        /// The index entry must be extracted before reading starts, because the description reads
        /// from the temporary file, not from the archive.
        /// </summary>
        public void BeginRestore()
        {
            m_archive.ExtractToFile(MailContentDescription.FileName, m_configFileName);
            Logger.Debug(String.Format("Config file extracted to {0}", m_configFileName));
            m_contentDescription.BeginRestore(new System.IO.StreamReader(m_configFileName), m_archive);
        }
        /// <summary>
        /// Ends the XML read before closing the archive, then removes the temporary index file.
        /// </summary>
        public void EndRestore()
        {
            Logger.Debug("EndRestore");
            m_contentDescription.EndRestore();
            Logger.Debug("Closing dump file");
            m_archive.close();

            System.IO.File.Delete(m_configFileName);
        }
        public CMailAccount NextAccount()
        {
            return m_contentDescription.NextAccount();
        }
        public MailMessage NextMessage()
        {
            return m_contentDescription.NextMessage();
        }
        /// <summary>
        /// FileMode.Create overwrites an existing target file.
        /// </summary>
        public void SaveMailMessageBodyToFile(MailMessage message, String filename)
        {
            // Bodies of messages converted from the older serialized format are already in memory;
            // others are extracted by their archive path.
            if (message.BodyContent != null) {
                using(System.IO.FileStream fs = new System.IO.FileStream(filename, System.IO.FileMode.Create))
                    fs.Write(message.BodyContent, 0, message.BodyContent.Length);
                return;
            }
            Logger.Debug(String.Format("Extracting message (UID:{0}) body from archive path: {1} to file: {2}", message.UID, message.BodyPath, filename));
            m_archive.ExtractToFile(message.BodyPath, filename);
        }   
        public String GetMailMessageBodyAsString(MailMessage message)
        {
            System.IO.StreamReader streamReader = null; 
            
            // ASCII decoding turns every byte above 127 into '?'.
            if (message.BodyContent != null) {
                return Encoding.ASCII.GetString(message.BodyContent);
            }
            else
            {
                Logger.Debug(String.Format("Extracting message (UID:{0}) body from archive path: {1}", message.UID, message.BodyPath));
                // StreamReader decodes the archive stream using its default UTF-8 handling.
                System.IO.Stream stream = m_archive.GetFileStream(message.BodyPath);
                streamReader = new System.IO.StreamReader(stream); 
            }
            string retval = streamReader.ReadToEnd();
            Logger.Debug(String.Format("Message content extracted. Size: {0}", retval.Length));
            return retval;
        }
    }
    /// <summary>
    /// Builds a backup. Call BeginDump, then for each account BeginDumpAccount, and for each
    /// message a SaveMailMessageBody call followed by DumpMessage, then EndDumpAccount, then
    /// EndDump.
    /// </summary>
    public class MailBackupWriter 
    {
        private IMailBackupContentWriter    m_contentWriter;

        private MailContentDescription      m_contentDescription;
        private string                      m_configFileName;
        /// <summary>
        /// One-based number of the next message in the current account; it names that message's
        /// body path.
        /// </summary>
        private int                         m_msgCounter = 0;

        #region public MailBackupWriter(IMailBackupContentWriter contentWriter)
        public MailBackupWriter(IMailBackupContentWriter contentWriter) {
            m_contentWriter      = contentWriter;

            m_contentDescription = new MailContentDescription();
            
            m_configFileName = System.IO.Path.GetTempFileName();
        }
        #endregion

        public void BeginDump() {
            m_contentDescription.BeginDump(m_configFileName);
        }
        /// <summary>
        /// The index must be closed and flushed before the content writer copies it, and the
        /// temporary file is deleted only after Save.
        /// </summary>
        public void EndDump() {
            m_contentDescription.EndDump();

            m_contentWriter.AddMailContentDescription(m_configFileName);
            m_contentWriter.Save();

            System.IO.File.Delete(m_configFileName);
        }
        public void BeginDumpAccount(CMailAccount mailAccount) {
            // Restarting at 1 means each account's bodies are numbered Msg1, Msg2 and so on within
            // its own folder.
            m_msgCounter = 1;
            // The folder uses the stored-domain name, the same name getMessageBodyPath uses, so
            // the folder and the paths line up.
            m_contentWriter.AddMailAccount(mailAccount.StoredUserNameWithDomain);
            m_contentDescription.WriteBeginMailAccount(mailAccount);
        }
        public void EndDumpAccount() {
            m_contentDescription.WriteEndMailAccount();
        }
        
        /// <summary>
        /// Advances the counter, so a body must be saved before its message is dumped or
        /// consecutive messages would share one path.
        /// </summary>
        public void DumpMessage(MailMessage message) 
        {
            if (message == null) {
                throw new ArgumentNullException("message");
            }
            m_contentDescription.WriteMailMessage(message);
            m_msgCounter++;
        }

        /// <summary>
        /// For account name A and counter 3 this gives "A/Msg3.msg".
        /// </summary>
        private String getMessageBodyPath(CMailAccount mailAccount) {
            return String.Format("{0}/Msg{1}.msg", mailAccount.StoredUserNameWithDomain, m_msgCounter);
        }

        public String SaveMailMessageBodyFromFile(CMailAccount mailAccount, String filePath) 
        {
            String pathInDump = getMessageBodyPath(mailAccount);
            MailLogger.Debug(String.Format("SaveMailMessageBodyFromFile {0} into path {1}", filePath, pathInDump));
            m_contentWriter.AddMailMessageFile(pathInDump, filePath);
            return pathInDump;
        }

        /// <summary>
        /// Code page 28591 (ISO-8859-1) maps each byte to one char, so the bytes survive as a
        /// string; the legacy writer writes them back with the same encoding.
        /// </summary>
        public String SaveMailMessageBodyFromStream(CMailAccount mailAccount, System.IO.MemoryStream stream) {
            return SaveMailMessageBodyFromString(mailAccount, Encoding.GetEncoding(28591).GetString(stream.ToArray()));
        }
        
        public String SaveMailMessageBodyFromString(CMailAccount mailAccount, string content) 
        {
            String pathInDump = getMessageBodyPath(mailAccount);
            m_contentWriter.AddMailMessageString(pathInDump, content);
            return pathInDump;
        }
    }

    /// <summary>
    /// Puts the index and all message bodies into a single compressed archive at the given path.
    /// </summary>
    public class MailBackupFileContentWriter : IMailBackupContentWriter {
        private PSAZipper m_archive;
        
        #region public MailBackupFileContentWriter(String dumpFile)
        /// <summary>
        /// The dump path is split into folder, base name and extension, and best-speed compression
        /// is used.
        /// </summary>
        public MailBackupFileContentWriter(String dumpFile) {
            m_archive = new PSAZipper(System.IO.Path.GetDirectoryName(dumpFile),
                    System.IO.Path.GetFileNameWithoutExtension(dumpFile),
                    System.IO.Path.GetExtension(dumpFile),
                    CompressionLevel.eCompressionLevel_BestSpeed,
                    0);
        }
        #endregion

        public void AddMailContentDescription(string fileName)
        { m_archive.addFileToZip(MailContentDescription.FileName, fileName); }

        public void AddMailAccount(string accountName)
        {
            //No folders creation required - all data stored as single file (dump file)
        }
        
        public void AddMailMessageFile(String pathInDump, String messageFilePath) {
            m_archive.addFileToZip(pathInDump, messageFilePath);
        }

        public void AddMailMessageString(String pathInDump, String messageFileContent) {
            m_archive.addStringToZip(pathInDump, messageFileContent);
        }

        /// <summary>
        /// Closes and disposes the archive, so no entries can be added after this call.
        /// </summary>
        public void Save()
        {
            m_archive.close();
            m_archive.Dispose();
        }
    }

    /// <summary>
    /// Writes the backup as a plain folder tree: the index file at the root and one subfolder per
    /// account.
    /// </summary>
    public class LegacyMailBackupContentWriter : IMailBackupContentWriter {
        private String m_dumpFolder;

        #region public LegacyMailBackupContentWriter(String dumpFolder)
        public LegacyMailBackupContentWriter(String dumpFolder) {
            m_dumpFolder = dumpFolder;
        }
        #endregion

        public void AddMailContentDescription(string fileName)
        { 
            System.IO.File.Copy(fileName, System.IO.Path.Combine(m_dumpFolder,MailContentDescription.FileName));
        }

        /// <summary>
        /// The account folder must exist before message files are copied or written into it, since
        /// neither call creates directories.
        /// </summary>
        public void AddMailAccount(string accountName)
        {
            String path = System.IO.Path.Combine(m_dumpFolder, accountName);
            if (!System.IO.Directory.Exists(path))
            {
                System.IO.Directory.CreateDirectory(path);
            }
        }

        /// <summary>
        /// File.Copy without overwrite throws if the target already exists.
        /// </summary>
        public void AddMailMessageFile(String pathInDump, String messageFilePath) {
            System.IO.File.Copy(messageFilePath, System.IO.Path.Combine(m_dumpFolder, pathInDump));
        }

        /// <summary>
        /// Code page 28591 turns each char back into one byte, restoring the bytes produced by
        /// SaveMailMessageBodyFromStream.
        /// </summary>
        public void AddMailMessageString(String pathInDump, String messageFileContent) {
            System.IO.File.WriteAllText(System.IO.Path.Combine(m_dumpFolder, pathInDump), messageFileContent, Encoding.GetEncoding(28591));
        }

        /// <summary>
        /// Nothing is buffered: every file was already written when it was added.
        /// </summary>
        public void Save() { }
    }

    #region public class MailContentDescription
    /// <summary>
    /// Writes and reads the XML index, an Accounts element holding Account elements, each with
    /// MessageFile children. Only one write and one read may be active at a time.
    /// </summary>
    public class MailContentDescription
    {
        public const string FileName = "MailMigrator.xml";

        string m_FileName;
        /// <summary>
        /// Non-null only between BeginDump and EndDump; the Write methods use it without checking.
        /// </summary>
        XmlTextWriter m_writer;
        /// <summary>
        /// Non-null only between BeginRestore and EndRestore; accessed through DumpReader, which
        /// enforces this.
        /// </summary>
        XmlTextReader m_reader;
        PSAUnZipper m_archive;

        #region Dump
        public void BeginDump(string fileName)
        {
            m_FileName = fileName;
            if(m_writer != null)
                throw new InvalidOperationException("Dump already started!");

            // A null encoding makes XmlTextWriter use UTF-8.
            m_writer = new XmlTextWriter(m_FileName, null);
            m_writer.WriteStartDocument();
            m_writer.WriteStartElement(CMailAccount.Node_Accounts);
        }
        /// <summary>
        /// Closes the Accounts element and the document, then clears m_writer so a later BeginDump
        /// can start again.
        /// </summary>
        public void EndDump()
        {
            if(m_writer == null)
                throw new InvalidOperationException("Dump do not started!");

            m_writer.WriteEndElement();
            m_writer.WriteEndDocument();
            m_writer.Flush();
            m_writer.Close();
            m_writer = null;
        }
        /// <summary>
        /// The element is left open with an empty password and the stored domain written as Domain,
        /// so messages become its children until WriteEndMailAccount.
        /// </summary>
        public void WriteBeginMailAccount(CMailAccount mailAccount)
        {
            CMailAccount.WriteMailAccount(mailAccount, m_writer, false, true, true);
        }
        public void WriteEndMailAccount()
        {
            m_writer.WriteEndElement();
        }
        /// <summary>
        /// Attributes only, so the writer emits an empty MessageFile element, which NextMessage
        /// reads back through its attribute branch.
        /// </summary>
        public void WriteMailMessage(MailMessage mailMessage)
        {
            m_writer.WriteStartElement("MessageFile");
            m_writer.WriteAttributeString("UID", mailMessage.UID);
            m_writer.WriteAttributeString("Body", mailMessage.BodyPath);
            m_writer.WriteAttributeString("Folder", mailMessage.FolderName);
            m_writer.WriteAttributeString("Flags", mailMessage.MailMessageFlagsToString());
            m_writer.WriteEndElement();
        }
        #endregion

        #region Restore
        /// <summary>
        /// Throws outside a BeginRestore/EndRestore pair instead of failing with a null reference.
        /// </summary>
        XmlTextReader DumpReader
        {
            get
            {
                if (m_reader == null)
                    throw new InvalidOperationException("Call begin restore first!");

                return m_reader;
            }
        }

        public void BeginRestore(System.IO.TextReader textReader, PSAUnZipper archive)
        {
            if(m_reader != null)
                throw new InvalidOperationException("Restore already started!");
            m_reader    = new XmlTextReader(textReader);
            // External resources referenced by the index are not resolved.
            m_reader.XmlResolver = null;
            m_archive   = archive;
        }
        public void EndRestore()
        {
            if(m_reader == null)
                throw new InvalidOperationException("Restore was not started!");

            m_reader.Close();
            m_reader  = null;
        }
        /// <summary>
        /// Return next account
        /// </summary>
        /// <returns>CMailAccount object or null</returns>
        public CMailAccount NextAccount()
        {
            // Leaves the reader positioned on the Account element it returns, which NextMessage
            // relies on to read that account's children; returns null at the end of the document.
            while (DumpReader.Read())
            {
                if (CMailAccount.IsMailAccountNode(DumpReader))
                {
                    return CMailAccount.ReadMailAccount(DumpReader);
                }
            }
            return null;
        }
        /// <summary>
        /// Returns the next message of the current account, or null once the account's end element
        /// or the document end is reached. Three forms are read: an inline base64 "Message", a
        /// "MessageFile" whose text is an archive path, and an empty "MessageFile" carrying only
        /// attributes.
        /// </summary>
        public MailMessage NextMessage()
        {
            // A self-closing Account element has no children or end element, so reading on would
            // walk into the next account.
            if (DumpReader.Name == CMailAccount.Node_Account && DumpReader.IsEmptyElement) {
                return null;
            }
            while (DumpReader.Read())
            {
                if (MailMessage.IsMailMessageNode(DumpReader))
                {
                    // Inline form: the element text is base64 of a deflate stream holding a
                    // binary-serialized message object.
                    if (DumpReader.Name == "Message") {
                        string bodyContentString = DumpReader.ReadString();
                        System.IO.MemoryStream input = new System.IO.MemoryStream(Convert.FromBase64String(bodyContentString));
			            input.Position = 0;
			            InflaterInputStream iis = new InflaterInputStream(input);

                        BinaryFormatter bf = new BinaryFormatter();
                        bf.Binder = new CMailMessageBinder();
                        CMailMessage oldStyleMessage = (CMailMessage)bf.Deserialize(iis);
                        return convertToMailMessage(oldStyleMessage);
                    } else if (DumpReader.Name == "MessageFile" && !DumpReader.IsEmptyElement) {
                        string bodyPath = DumpReader.ReadString();
                        System.IO.Stream stream = m_archive.GetFileStream(bodyPath);
			            InflaterInputStream iis = new InflaterInputStream(stream);
                        
                        BinaryFormatter bf = new BinaryFormatter();
                        bf.Binder = new CMailMessageBinder();
                        CMailMessage oldStyleMessage = (CMailMessage)bf.Deserialize(iis);
                        return convertToMailMessage(oldStyleMessage);
                    } else if (DumpReader.Name == "MessageFile") {
                        string UID = DumpReader.GetAttribute("UID");
                        string flags = DumpReader.GetAttribute("Flags");
                        MailMessage newStyleMessage = new MailMessage(UID);
                        newStyleMessage.BodyPath = DumpReader.GetAttribute("Body");
                        // Folder names in this form use "/" as the delimiter.
                        newStyleMessage.SetFolderName(DumpReader.GetAttribute("Folder"), "/");
                        if(!String.IsNullOrEmpty(flags))
                            newStyleMessage.MailMessageFlagsFromString(flags);
                        return newStyleMessage;
                    } else {
                        return null;
                    }
                }
                // Reaching this account's end element ends its messages, so the caller moves on
                // with NextAccount.
                if (DumpReader.NodeType == XmlNodeType.EndElement && DumpReader.Name == CMailAccount.Node_Account)
                {
                    return null;
                }
            }
            return null;
        }

        /// <summary>
        /// Copies the UID, then applies each subtype check independently: the body bytes for the
        /// RFC 822 type, and the flags and folder for the IMAP4 type.
        /// </summary>
        private static MailMessage convertToMailMessage(CMailMessage oldStyleMessage) {
            MailMessage migratorMessage = new MailMessage(oldStyleMessage.UID);
            if (oldStyleMessage is CRfc822MailMessage) {
                migratorMessage.BodyContent = ((CRfc822MailMessage)oldStyleMessage).BodyStream.ToArray();
            }
            if (oldStyleMessage is CIMAP4MailMessage) {
                migratorMessage.MailMessageFlags = ((CIMAP4MailMessage)oldStyleMessage).MailMessageFlags;
                // The folder is stored with a placeholder token as the delimiter rather than a
                // real separator character.
                migratorMessage.SetFolderName(((CIMAP4MailMessage)oldStyleMessage).FolderName, "<?FolderDelimiter?>");
            }

            return migratorMessage;
        }

        #endregion
    }
    #endregion
}
