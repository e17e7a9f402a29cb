/*
 * Checks that a message built through the IMapiCom interface reaches the mail program intact: it
 * points MAPI32_OUT at a temp file, sets recipients, subject, body and one attachment, calls Send,
 * then compares that file's text with the expected rendering.
 */
using System;
using System.IO;
using Xunit;

namespace MapiDotNetCOM.Tests
{
    public class MapiComTests
    {
        [Fact]
        public void SendThroughIMapiComHandsEveryPartToTheMailProgram()
        {
            string attachment = Path.GetTempFileName();
            string output = Path.GetTempFileName();
            Environment.SetEnvironmentVariable("MAPI32_OUT", output);
            try
            {
                IMapiCom mail = new MapiCom();
                mail.AddToRecipient("Ann Lee", "ann@example.org");
                // The empty display name is expected to come out as the address itself, per the Cc
                // line below.
                mail.AddCcRecipient("", "cy@example.org");
                mail.AddBccRecipient("Di", "di@example.org");
                mail.Subject = "Report";
                mail.Body = "Hi Ann,\nsee the report.";
                mail.AddAttachment(attachment);
                mail.Send();

                Assert.Equal(string.Join("\n",
                    "To: Ann Lee <ann@example.org>",
                    "Cc: cy@example.org <cy@example.org>",
                    "Bcc: Di <di@example.org>",
                    "Subject: Report",
                    "Attachment: " + Path.GetFileName(attachment) + " (" + attachment + ")",
                    "",
                    "Hi Ann,",
                    "see the report.",
                    ""), File.ReadAllText(output));
            }
            finally
            {
                // Runs even when Send or the assertion throws, so the variable and temp files
                // never outlive the test.
                Environment.SetEnvironmentVariable("MAPI32_OUT", null);
                File.Delete(attachment);
                File.Delete(output);
            }
        }
    }
}
