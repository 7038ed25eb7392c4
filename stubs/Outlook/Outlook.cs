// Stand-in for Outlook's COM object Outlook.Application, which the add-in creates by name to
// prepare a support e-mail. There is no Outlook here: a mail item records its recipients,
// subject, body and attachments, and Display writes them to a text file in the temp folder's
// Outlook subfolder (the file a user would see as the opened message). Nothing is sent.
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;

namespace Outlook
{
    [ProgId("Outlook.Application")]
    public class Application
    {
        /// <summary>Item type 0 is a mail item, the only kind the add-in asks for.</summary>
        public MailItem CreateItem(int itemType)
        {
            return new MailItem();
        }
    }

    public class MailItem
    {
        public string To { get; set; } = "";
        public string Subject { get; set; } = "";
        public string Body { get; set; } = "";
        public Attachments Attachments { get; } = new Attachments();

        public void Display()
        {
            string folder = Path.Combine(Path.GetTempPath(), "Outlook");
            Directory.CreateDirectory(folder);
            string mail = Path.Combine(folder, "Mail_" + DateTime.Now.ToString("yyyyMMdd_HHmmss_fff") + ".txt");
            List<string> lines = new List<string> { "To: " + To, "Subject: " + Subject };
            foreach (string file in Attachments) lines.Add("Attachment: " + file);
            lines.Add("");
            lines.Add(Body);
            File.WriteAllLines(mail, lines);
        }
    }

    public class Attachments : List<string>
    {
        /// <summary>Type 1 attaches a copy of the file; the copy is what the message keeps.</summary>
        public void Add(string source, int type)
        {
            string copy = Path.Combine(Path.GetTempPath(), "Outlook", "Attachments", Guid.NewGuid().ToString("N"), Path.GetFileName(source));
            Directory.CreateDirectory(Path.GetDirectoryName(copy));
            File.Copy(source, copy);
            Add(copy);
        }
    }
}
