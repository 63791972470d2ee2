/*
 * Runs external commands through the command interpreter named by COMSPEC and returns their exit
 * code and captured output. escapeCmdArgument quotes one argument for a callee's command line, and
 * escapeCmdLine adapts a whole argument string to the interpreter's special characters.
 * execExtUtil builds the "/c" command line with escapeCmdLine, can feed standard input, reads
 * stdout and stderr at the same time, and packs both into an ExecResult. The shorter overloads
 * pass null input, a null environment, non-UTF-8 mode and a null working directory down to the
 * six-argument form. execUtil always uses UTF-8 mode and throws when the exit code is non-zero.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;

namespace psacommon
{	
    public class ExecUtils
    {
        /// <summary>
        /// ExitCode stays -1 until execExtUtil copies the process exit code into it; OutputString
        /// holds stdout, then stderr.
        /// </summary>
        public class ExecResult
        {
            public int ExitCode = -1;
            public string OutputString = "";
        };  

        /// <summary>
        /// Convert strings from direct .exe call to string appropriate for cmd.exe call 
        /// </summary>
        /// <param name="arg">cmd.exe string</param>
        /// <returns></returns>
        private const string esc1 = "\"&<>[]{}^=;!'+,`~|";
        /// <summary>
        /// Characters that escapeCmdLine treats as interpreter operators, shielding them with a
        /// caret or a quote depending on quote parity.
        /// </summary>
        private const string esc2 = "&<>^|()";
        private enum STATE {ST0, ST1, ST2};
        /// <summary>
        /// Returns arg unchanged when it has no whitespace and no character from esc1; otherwise
        /// wraps it in double quotes, puts a backslash before each quote and doubles every
        /// backslash run that ends just before a quote or at the end of the string.
        /// </summary>
        public static string escapeCmdArgument( string arg )
        {
            // check whether we need do anything
            bool escape = false;
            // An empty argument still becomes "" so it is not lost from the command line.
            if(arg == "") 
                escape = true; // quote empty argument
            else 
                foreach(char t in arg) 
                    if(Char.IsWhiteSpace(t) || esc1.IndexOf(t)!=-1) {
                        escape = true;
                        break;
                    }
            if(!escape)
                return arg;

            // OK, we need do string conversion
            StringBuilder result = new StringBuilder(arg.Length*2);
            // flag escape mode
            bool hide_quote = true;
            // scan string backward
            for (int i = arg.Length-1; i>=0 ; i--)  
            {
                // The string is built from the end, and hide_quote starts true because the last
                // character is followed by the added closing quote; this is why trailing
                // backslashes are doubled.
                result.Insert(0, arg[i]);
            
                // escape '"' is always, '\' is escape only before '"'
                hide_quote = arg[i] == '"' || (arg[i] == '\\' && hide_quote);
                // Example: a b\ becomes "a b\\", and a"b becomes "a\"b".
                if (hide_quote) // hide '"'
                    result.Insert(0, '\\');   // escape next arg[i]
            }
            // The surrounding quotes are added only after the loop, so they are never escaped.
            result.Insert(0, '"');
            result.Append('"');
            return result.ToString();
        }

        /// <summary>
        /// Copies arg character by character, using a three-state scanner that tracks whether it is
        /// inside a quoted section and passes backslash-escaped characters through unchanged.
        /// </summary>
        public static string escapeCmdLine(string arg) 
        {
/* BNF cmd.exe language grammar:
    <cmd>           : <cmd-segment> {'|' <cmd-segment>} {{'&'|'&&'|'||'} <cmd>} 
    <cmd-segment>   : [<redir>] <pipable-cmd> {<redir>}
    <pipable-cmd>   : {<char>}+ |  [<redir>] '"' {<char>}+ '"' <args> {<redir>}
    <args>          : :  {' '} {<char>}
    <redir>         : '<'|'>'|... 
*/
            // do same but don't escape quoting sections
            StringBuilder result = new StringBuilder(arg.Length*2);
            // Counts every double quote, including ones escaped with a backslash, so its parity
            // can differ from the scanner state.
            int cnt_quotes = 0;
            STATE state = STATE.ST0;
            for (int i = 0; i<arg.Length ; i++)  
            {
                if(arg[i]=='"') 
                    cnt_quotes ++;
                switch(state) 
                {
                    // Outside a quoted section a quote opens one; an operator seen while the quote
                    // count is odd gets a quote put in front of it.
                    case STATE.ST0: // command
                        if(arg[i]=='"') 
                            state = STATE.ST1;
                        else
                            if( esc2.IndexOf(arg[i])!=-1 && (cnt_quotes & 1) == 1 ) 
                                result.Append('"');
                        result.Append(arg[i]);
                        continue;
                    // Inside a quoted section an operator gets a caret when the quote count is
                    // even. Example: "a\"&" becomes "a\"^&", because the escaped quote makes the
                    // count 2 when the ampersand is reached.
                    case STATE.ST1:
                        if(esc2.IndexOf(arg[i])!=-1) {
                            // directive or special char
                            if((cnt_quotes & 1) != 1) 
                                result.Append('^');
                            result.Append(arg[i]);
                            continue;
                        } else { // argument
                            result.Append(arg[i]);
                            // A backslash sends the next character to ST2, so an escaped quote
                            // does not end the section.
                            if(arg[i]=='\\') { // "\""
                                state = STATE.ST2;
                                continue;
                            } 
                            if(arg[i]=='"') {
                                state = STATE.ST0;
                                continue;
                            }
                            continue;
                        }
                    // Copies the character after a backslash as is and goes back to the quoted
                    // state.
                    case STATE.ST2:
                        result.Append(arg[i]);
                        state = STATE.ST1;
                        continue;
                }                 
            }
            return result.ToString();
        }

        public static ExecResult execExtUtil(string utilName, string Arguments)
        {
            return execExtUtil(utilName,Arguments, null, null, false);
        }

        public static ExecResult execExtUtil(string utilName, string Arguments, bool utf8Utility)
        {
            return execExtUtil( utilName, Arguments, null, null, utf8Utility);
        }

        public static ExecResult execExtUtil(string utilName, string Arguments, string inputString, Hashtable envs)
        {
            return execExtUtil( utilName, Arguments, inputString, envs, false);
        }
        public static ExecResult execExtUtil(string utilName, string Arguments, string inputString, Hashtable envs, bool utf8Utility)
        {
            return execExtUtil( utilName, Arguments, inputString, envs, utf8Utility, null);
        }


        /// <summary>
        /// A null workingDirectory means the system directory; envs entries override variables
        /// inherited by the child.
        /// </summary>
        public static ExecResult execExtUtil( string utilName, string Arguments, string inputString, Hashtable envs, bool utf8Utility, string workingDirectory)
        {
            string cmdCommand = Environment.GetEnvironmentVariable("COMSPEC");
            if ( cmdCommand == null ||  cmdCommand.Length == 0 )
                cmdCommand = "cmd.exe";

            string shellArguments;                    
            // With no utilName, Arguments is the whole command; otherwise the program name is
            // quoted inside the outer quotes that follow "/c".
            if ( utilName.Length == 0 )
                shellArguments = "/c \"" + escapeCmdLine(Arguments) + "\"";
            else
                shellArguments = "/c \"\"" + utilName + "\" " + escapeCmdLine(Arguments) + "\"";

            Process proc = new Process();
            proc.StartInfo.UseShellExecute = false;
            proc.StartInfo.RedirectStandardOutput = true;
            proc.StartInfo.RedirectStandardError = true;
            if ( inputString != null )
                proc.StartInfo.RedirectStandardInput = true;
            proc.StartInfo.FileName = cmdCommand;
            proc.StartInfo.Arguments = shellArguments;
            proc.StartInfo.CreateNoWindow = true;
            
            if (workingDirectory != null)
                proc.StartInfo.WorkingDirectory = workingDirectory;
	        else
       	        proc.StartInfo.WorkingDirectory = Environment.SystemDirectory;

            if(envs != null) {
                foreach( string key in envs.Keys ) {
                    proc.StartInfo.EnvironmentVariables[key] = (string)envs[key];
                }
            }

	        proc.Start();

            // Input is written before any output is read, and the stream is closed so the child
            // sees end of input.
            if (inputString != null)
            {
                // In UTF-8 mode the bytes go straight to the base stream, so the writer's own
                // encoding is not applied.
                if(utf8Utility)
                {
                    UTF8Encoding encoding = new UTF8Encoding();
                    Byte[] buf = encoding.GetBytes(inputString);
                    proc.StandardInput.BaseStream.Write(buf,0,buf.Length);                   
                    proc.StandardInput.Close();
                }
                else
                {
                    proc.StandardInput.Write(inputString);
                    proc.StandardInput.Close();
                }
            }
			ExecResult result = new ExecResult();
            string buffer = string.Empty,
				errBuffer = string.Empty;

            // In UTF-8 mode both streams are decoded as UTF-8 bytes rather than with the reader's
            // default encoding. Stderr is read on a separate thread while stdout is read, so neither
            // pipe can fill up and block the child.
            if (utf8Utility)
            {
                Thread errReader = new Thread(delegate() { errBuffer = GetReaderString(proc.StandardError); });
                errReader.Start();
                buffer = GetReaderString(proc.StandardOutput);
                errReader.Join();
            }
            else
            {
                Thread errReader = new Thread(delegate() { errBuffer = proc.StandardError.ReadToEnd(); });
                errReader.Start();
                buffer = proc.StandardOutput.ReadToEnd();
                errReader.Join();
            }

            string outputString = buffer;
            // The "-----" separator line is added only when both stdout and stderr contain
            // non-whitespace text; otherwise they are joined directly.
            if (!string.IsNullOrEmpty(errBuffer) && !string.IsNullOrEmpty(errBuffer.Trim()) && !string.IsNullOrEmpty(outputString) && !string.IsNullOrEmpty(outputString.Trim()))
            {
                outputString += Environment.NewLine;
                outputString = outputString + "-----" + Environment.NewLine;
            }
            outputString += errBuffer;
            result.OutputString = outputString;
            // Both pipes have reached end of stream by now, so this wait returns once the process
            // has exited and ExitCode can be read.
            proc.WaitForExit();
            result.ExitCode = proc.ExitCode;

			return result;
		}

        /// <summary>
        /// Reads the base stream one byte at a time until ReadByte returns -1, then decodes all
        /// collected bytes as UTF-8 in one step so multi-byte characters are never split.
        /// </summary>
        private static string GetReaderString(StreamReader outputReader)
        {
            ArrayList ar = new ArrayList();
            int inbuff;
            while (true)
            {
                inbuff = outputReader.BaseStream.ReadByte();
                if (0 > inbuff) break;
                ar.Add((byte)inbuff);
            }
            Byte[] b = (Byte[])ar.ToArray(System.Type.GetType("System.Byte"));
            UTF8Encoding enc = new UTF8Encoding();
            return enc.GetString(b);
        }

        public static string execUtil(string utilName, string Arguments)
        {
            return execUtil(utilName, Arguments, null, null);
        }

        /// <summary>
        /// Always runs in UTF-8 mode; on a non-zero exit the exception message carries the command
        /// and the combined output.
        /// </summary>
        public static string execUtil(string utilName, string Arguments, string inputString, Hashtable envs)
        {
            ExecResult res = execExtUtil(utilName, Arguments, inputString, envs, true);
            if(res.ExitCode!=0)                
                throw new Exception("Error in execute ''" + utilName + "' " + Arguments + "':" + Environment.NewLine + Environment.NewLine + res.OutputString);                
            return res.OutputString;
        }

    }
}
