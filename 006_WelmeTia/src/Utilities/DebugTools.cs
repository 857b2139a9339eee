/*
 * Routes exceptions to the debug output and to an appended text report on a fixed network share,
 * and can also send a message by SMTP. HandleException writes the exception to debug output, then
 * ReportException builds the report text and passes it to RepoertToFile. The report holds the
 * executable name, the entry assembly's last write time, the exception text, the computer name and
 * a timestamp. Each reporting step catches its own failures and writes them to debug output, so
 * callers never receive an exception from here.
 */
using System;
using System.IO;
using System.Text;
using System.Reflection;
using System.Net.Mail;
using System.Diagnostics;
using System.ComponentModel;

namespace WelmeTia.Utilities
{
    public static class DebugTools
    {
        public const string BugReportPathForFile = "\\\\reports.example\\netdrive\\AutoExceptionReports\\InstrumentsTester";

        public static void HandleException(Exception ex)
        {
            Debug.WriteLine(ex);
            ReportException(ex);
        }

        /// <summary>
        /// The message is always written, but the exception is reported only when one is given. A
        /// null ex therefore logs the message alone.
        /// </summary>
        public static void HandleExceptionWithExtraMessage(string msg, Exception ex=null)
        {
            Debug.WriteLine(msg);
			
            if( ex != null ) {
				HandleException(ex);
			}
		}
		
        private static void ReportException(Exception ex)
        {
            if(ex == null) return;

            try
            {
                String bugReport = new StringBuilder().
                                            Append($"{SystemTools.GetAppExecutableName()} \r\n").
                                            Append($"Build Date: {File.GetLastWriteTime(Assembly.GetEntryAssembly()?.Location ?? string.Empty).ToString(StringTools.CurrentAppCulturInfo)} \r\n").
                                            Append(ex.ToString()).
                                            Append($"\r\non computer {SystemTools.GetComputerName()}").
                                            Append($"\r\nat {SystemTools.LogTimeMillisecond()}").
                                            ToString();

                // The file name is the log prefix plus ".exception.txt". Any failure while
                // building the report, including the file-time lookup, is caught below.
                RepoertToFile(SystemTools.LogFileNamePrefixGenerator() + ".exception.txt", bugReport);
            }
            catch(Exception e)
            {
                Debug.WriteLine(e);
            }
        }

        public static void RepoertToFile(string fileName, string reportContent)
        {
            try
            {
                // AppendAllText creates the file if it is missing and otherwise appends to it, so
                // reports written under the same name accumulate in one file.
                System.IO.File.AppendAllText(System.IO.Path.Combine(BugReportPathForFile, fileName), reportContent);
            }
            catch(Exception ex)
            {
                Debug.WriteLine(ex);
            }
        }

        public static void ReportViaEmail(string mailFrom, string mailTo, string subject, string body)
        {
            try
            {
                SmtpClient smtpClient = new("mail.example", 465);
                using MailMessage mailMessage = new(mailFrom, mailTo);
            
                mailMessage.Body = body;
                mailMessage.Subject = subject;

                smtpClient.DeliveryMethod = SmtpDeliveryMethod.Network;
                smtpClient.EnableSsl = true;

                smtpClient.Credentials = new System.Net.NetworkCredential("xxxxxxxxx", "xxxxxxxxx");
                smtpClient.SendCompleted += Client_SendCompleted;

                var x = smtpClient.ServicePoint;

                // Send blocks until the server accepts or rejects the message. A failure is
                // written to debug output and is not rethrown.
                smtpClient.Send(mailMessage);
                
            }
            catch(Exception ex)
            {
                Debug.WriteLine(ex);
            }
        }

        private static void Client_SendCompleted(object sender, AsyncCompletedEventArgs e)
        {
            System.Diagnostics.Debug.WriteLine("-----------Succeeded to report bugs via email!-----------");
        }
    }
}
