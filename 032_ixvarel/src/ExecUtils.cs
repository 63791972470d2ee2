/*
 * Runs external commands through the command interpreter and collects their exit code and combined
 * output. escapeCmdArgument quotes single arguments, and escapeCmdLine rewrites a whole argument
 * string before it is wrapped into a /c command. The execExtUtil overloads all lead to one method,
 * which starts the process, optionally feeds stdin, reads stdout and stderr concurrently and then
 * waits for exit. execUtil fixes UTF-8 mode and turns a non-zero exit code into an exception.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Collections;
using System.Text;
using System.Threading;

namespace ixvarel
{
    /// <summary>
    /// Utilites for execute program and get result from output
    /// </summary>
    public class ExecUtils
    {
        /// <summary>
        /// ExitCode stays -1 and OutputString empty until execExtUtil fills them after the process
        /// exits.
        /// </summary>
        public class ExecResult
        {
            public int    ExitCode = -1;
            public string OutputString = "";
        }

        // needed for proper command string escaping
		private const string esc1 = "\"&<>[]{}^=;!'+,`~|"; // these chars need only be enclosed in double quotes
		/// <summary>
		/// esc1 only decides whether escapeCmdArgument adds quotes, while esc2 drives the caret and
		/// quote insertion in escapeCmdLine.
		/// </summary>
		private const string esc2 = "&<>^|()"; // these chars need be escaped with a caret not only in unquoted mode

        /// <summary>
        /// Returns the argument unchanged unless it is empty or holds whitespace or an esc1
        /// character. Otherwise it wraps the argument in quotes, puts a backslash before each
        /// quote, and doubles backslashes that precede a quote or the end.
        /// </summary>
        public static string escapeCmdArgument(string arg)
        {
            bool needQuotes = false;

            if (arg == "")
                needQuotes = true;
            else
			{
				foreach (char ch in arg)
				{
					if (Char.IsWhiteSpace(ch) || (esc1.IndexOf(ch) != -1))
					{
						needQuotes = true;
						break;
					}
				}
			}

            if (!needQuotes)
                return arg;

            StringBuilder carg = new StringBuilder(arg.Length * 2);

            // inserting char-by-char from backward so as to be able
            // to properly double backslash at the end of the argument
            bool needDoubling = true;
            // Walking backwards tells each character what follows it; the initial true stands for
            // the closing quote added afterwards. The input say "hi" becomes "say \"hi\"", and a
            // b\ becomes "a b\\", while the backslash in a\b c stays single.
            for (int i = arg.Length - 1; i >= 0; --i)
            {
                carg.Insert(0, arg[i]);

                needDoubling = arg[i] == '"'
                            || (arg[i] == '\\' && needDoubling);

                if (needDoubling)
                    carg.Insert(0, '\\');
            }

            carg.Insert(0, '"');
            carg.Append('"');
            return carg.ToString();
        }

        /// <summary>
        /// quotesNumber counts every quote read so far, escaped ones included, while status honours
        /// backslash escapes, so the two disagree after a \" inside quotes. An esc2 character
        /// inside quotes gets a caret when the count is even. Outside quotes it gets a quote
        /// inserted before it when the count is odd. Example: "a\"b&amp;c" becomes "a\"b^&amp;c",
        /// because the count is 2 when &amp; is read.
        /// </summary>
        public static string escapeCmdLine(string arg)
        {
            StringBuilder newarg = new StringBuilder(arg.Length * 2);
            int quotesNumber = 0;
			int status  = 0;

            for (int i = 0; i < arg.Length; ++i)
            {
				if (arg[i] == '"')
					quotesNumber++;

				switch (status)
				{
					case 0: // neither inside quoted string nor after backslash
						if (arg[i] == '"')
							status = 1;
						else if (esc2.IndexOf(arg[i]) != -1 && (quotesNumber & 1) == 1)
							newarg.Append('"');
						newarg.Append(arg[i]);
						break;
					case 1: // inside quoted string
						if (esc2.IndexOf(arg[i]) != -1)
						{
							if ((quotesNumber & 1) != 1)
								newarg.Append('^');
							newarg.Append(arg[i]);
						}
						else
						{
							newarg.Append(arg[i]);
							if (arg[i] == '\\')
								status = 2;
							else if (arg[i] == '"')
								status = 0;
						}
						break;
					case 2: // inside quoted string, previous character was a backslash
						newarg.Append(arg[i]);
						status = 1;
						break;
				}
			}

            return newarg.ToString();
        }

        /// <summary>
        ///  Execute utility in commmand line
        /// </summary>
        /// <param name="utilName">Utility name - if null, Arguments must contain name of utility and all arguments</param>
        /// <param name="Arguments">Arguments for utility</param>
        /// <returns>OutputString from execute program</returns>
        public static ExecResult execExtUtil(string utilName, string Arguments)
        {
            // Each shorter overload passes null for input, environment and working directory, and
            // false for utf8Utility unless it is given.
            return execExtUtil(utilName, Arguments, null, null, false);
        }

        public static ExecResult execExtUtil(string utilName, string Arguments, bool utf8Utility)
        {
            return execExtUtil(utilName, Arguments, null, null, utf8Utility);
        }

        public static ExecResult execExtUtil(string utilName, string Arguments, string inputString, Hashtable envs)
        {
            return execExtUtil(utilName, Arguments, inputString, envs, false);
        }

        public static ExecResult execExtUtil(string utilName, string Arguments, string inputString, Hashtable envs, bool utf8Utility)
        {
            return execExtUtil(utilName, Arguments, inputString, envs, utf8Utility, null);
        }

        /// <summary>
        /// Blocks until the child exits. The command runs through COMSPEC, or cmd.exe when that is
        /// unset, with /c and one extra pair of outer quotes. For utilName "tool.exe" and Arguments
        /// "-x 1" the arguments become /c ""tool.exe" -x 1".
        /// </summary>
        public static ExecResult execExtUtil(string utilName, string Arguments, string inputString, Hashtable envs, bool utf8Utility, string workingDirectory)
        {
            string cmdCommand = Environment.GetEnvironmentVariable("COMSPEC");

            if (null == cmdCommand || cmdCommand.Length == 0)
            {
                cmdCommand = "cmd.exe";
            }

            string args;
            // With no utilName, Arguments must carry the program name itself.
            if (string.IsNullOrEmpty(utilName))
            {
                args = "/c \"" + escapeCmdLine(Arguments) + "\"";
            }
            else
            {
                // utilName is neither null nor empty here.
                args = "/c \"\"" + utilName + "\" " + escapeCmdLine(Arguments) + "\"";
            }

            Process myProcess = new Process();
            // UseShellExecute must be false for stream redirection and for
            // StartInfo.EnvironmentVariables to take effect.
            myProcess.StartInfo.UseShellExecute = false;
            myProcess.StartInfo.RedirectStandardOutput = true;
            myProcess.StartInfo.RedirectStandardError = true;

            if (inputString != null)
                myProcess.StartInfo.RedirectStandardInput = true;

            myProcess.StartInfo.FileName = cmdCommand;
            myProcess.StartInfo.Arguments = args;
            myProcess.StartInfo.CreateNoWindow = true;

            if (null != workingDirectory)
            {
                myProcess.StartInfo.WorkingDirectory = workingDirectory;
            }
            else
            {
                // Defaults to the system directory, not the current directory, when no
                // workingDirectory is given.
                myProcess.StartInfo.WorkingDirectory = System.Environment.SystemDirectory;
            }

            if (envs != null)
            {
                // Entries add to or override the environment copied from this process; each value
                // is cast to string, so a non-string value throws.
                foreach (String key in envs.Keys)
                    myProcess.StartInfo.EnvironmentVariables[key] = (string)envs[key];
            }

            // Start the process.
            myProcess.Start();

            if (inputString != null)
            {
                // In UTF-8 mode the bytes go straight to the base stream, bypassing
                // StandardInput's own encoding. Both branches close stdin so the child sees end of
                // input.
                if (utf8Utility)
                {
                    UTF8Encoding encoding = new UTF8Encoding();
                    byte[] array = encoding.GetBytes(inputString);
                    myProcess.StandardInput.BaseStream.Write(array, 0, array.Length);
                    myProcess.StandardInput.Close();
                }
                else
                {
                    myProcess.StandardInput.Write(inputString);
                    myProcess.StandardInput.Close();
                }
            }

            ExecResult res = new ExecResult();

            string resStdOut = string.Empty;
            string resStdErr = string.Empty;
            if (utf8Utility)
            {
                // Stderr is read on a separate thread while stdout is read, so neither pipe
                // can fill up and block the child.
                Thread errReader = new Thread(delegate() { resStdErr = GetReaderString(myProcess.StandardError); });
                errReader.Start();
                resStdOut = GetReaderString(myProcess.StandardOutput);
                errReader.Join();
            }
            else
            {
                Thread errReader = new Thread(delegate() { resStdErr = myProcess.StandardError.ReadToEnd(); });
                errReader.Start();
                resStdOut = myProcess.StandardOutput.ReadToEnd();
                errReader.Join();
            }

            string output = resStdOut;
            // The "-----" separator is added only when both stdout and stderr hold non-whitespace
            // text. Stderr always follows stdout; for example, stdout "ok" and stderr "warn" give
            // "ok", NewLine, "-----", NewLine, "warn".
            if (!string.IsNullOrEmpty(resStdErr) && !string.IsNullOrEmpty(resStdErr.Trim())
                && !string.IsNullOrEmpty(output) && !string.IsNullOrEmpty(output.Trim()))
            {
                output += System.Environment.NewLine;
                output += "-----" + System.Environment.NewLine;
            }
            output += resStdErr;
            res.OutputString = output;
            myProcess.WaitForExit();
            res.ExitCode = myProcess.ExitCode;

            return res;
        }

        /// <summary>
        /// Reads the underlying stream byte by byte to its end and decodes everything as UTF-8 at
        /// once, so multi-byte characters are never split across reads. It bypasses the
        /// StreamReader's buffer, so it must not be mixed with reads through that reader.
        /// </summary>
        private static string GetReaderString(StreamReader outputReader)
        {
            ArrayList bytes = new ArrayList();
            int nextByte;
            while (true)
            {
                nextByte = outputReader.BaseStream.ReadByte();
                if (0 > nextByte)
                {
                    break;
                }
                bytes.Add((byte)nextByte);
            }
            byte[] stdOutBytes = (byte[])bytes.ToArray(typeof(byte));
            UTF8Encoding encoding = new UTF8Encoding();
            return encoding.GetString(stdOutBytes);
        }

        /// <summary>
        ///  Execute utility in commmand line
        /// </summary>
        /// <param name="utilName">Utility name - if null, Arguments must contain name of utility and all arguments</param>
        /// <param name="Arguments">Arguments for utility</param>
        /// <returns>OutputString from execute program</returns>
        public static string execUtil(string utilName, string Arguments)
        {
            return execUtil(utilName, Arguments, null, null);
        }
        /// <summary>
        /// Always uses UTF-8 mode. A non-zero exit code throws with the code, the command and the
        /// full output in the message; on success only the output text is returned.
        /// </summary>
        public static string execUtil(string utilName, string Arguments, string inputString, Hashtable envs)
        {
            ExecResult res = execExtUtil(utilName, Arguments, inputString, envs, true);

            if (res.ExitCode != 0)
            {
                throw new Exception("Error (" + res.ExitCode + ") in execute ''" + utilName + "' " + Arguments + "':" + System.Environment.NewLine + System.Environment.NewLine + res.OutputString);
            }

            return res.OutputString;
        }
    }
}
