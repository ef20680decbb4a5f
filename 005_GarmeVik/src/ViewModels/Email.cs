using System;
using System.Collections.Generic;

namespace GarmeVik.ViewModels
{
    public class Email
    {
        public EmailAddress? Sender { get; set; }
        public string Recipient { get; set; }
        public EmailAddress? ReplyTo { get; set; }
        public string? Subject { get; set; }
        public string? Body { get; set; }
        public List<EmailAttachment> Attachments { get; set; } = new();
    }

    public class EmailAttachment
    {
        public string FileName { get; set; }
        public string ContentType { get; set; } = "application/octet-stream";
        public byte[] Content { get; set; } = Array.Empty<byte>();
    }
}
