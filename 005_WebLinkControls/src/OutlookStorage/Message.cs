/*
 * Wraps a MsgReader Outlook message, opened read-only from a path or a stream, as an IEmail.
 * Properties map the reader's fields and use fixed defaults when a field is absent: null for a
 * missing sender, DateTime.MinValue for a missing date, and "1" for a missing importance.
 * Recipients and attachments are wrapped in small private adapter classes. Each property access
 * builds these wrappers anew from the underlying message. Dispose releases the underlying message,
 * so the object must not be used after it is disposed.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using WebLinkControls;
using Storage = MsgReader.Outlook.Storage;

namespace OutlookStorage
{
    /// <summary>
    /// Settings the Outlook .msg reader is opened with: the user's settings of the session.
    /// </summary>
    public class OutlookWebServiceSettings
    {
        public readonly UserSettings UserSettings;

        public OutlookWebServiceSettings(UserSettings settings)
        {
            UserSettings = settings;
        }
    }

    /// <summary>
    /// An Outlook .msg e-mail, read with the MsgReader package, as an IEmail.
    /// </summary>
    public class Message : IEmail
    {
        private readonly Storage.Message m_msg;
        private readonly OutlookWebServiceSettings m_settings;

        public Message(string path, OutlookWebServiceSettings settings)
        {
            m_msg = new Storage.Message(path, FileAccess.Read);
            m_settings = settings;
        }

        public Message(Stream stream, OutlookWebServiceSettings settings)
        {
            m_msg = new Storage.Message(stream, FileAccess.Read, false);
            m_settings = settings;
        }

        public string BodyText { get { return m_msg.BodyText; } }
        public string From { get { return m_msg.Sender == null ? null : m_msg.Sender.DisplayName; } }
        public string FromEmail { get { return m_msg.Sender == null ? null : m_msg.Sender.Email; } }
        public string ReceivedByEmail { get { return m_msg.ReceivedBy == null ? null : m_msg.ReceivedBy.Email; } }
        public string Subject { get { return m_msg.Subject; } }
        /// <summary>
        /// DateTimeOffset.DateTime keeps the clock time but drops the offset, so the result has
        /// DateTimeKind.Unspecified.
        /// </summary>
        public DateTime TimeReceived { get { return m_msg.ReceivedOn.HasValue ? m_msg.ReceivedOn.Value.DateTime : DateTime.MinValue; } }
        public DateTime TimeSent { get { return m_msg.SentOn.HasValue ? m_msg.SentOn.Value.DateTime : DateTime.MinValue; } }
        /// <summary>
        /// The importance enum's numeric value is returned as text, and "1" is returned when the
        /// message has none.
        /// </summary>
        public string XPriority { get { return m_msg.Importance.HasValue ? ((int)m_msg.Importance.Value).ToString() : "1"; } }

        public IEnumerable<IRecipient> Recipients
        {
            // This query is lazy. Each enumeration, including those in RecipientsDisplayName and
            // Addresses, creates new Recipient wrappers.
            get { return m_msg.Recipients.Select(r => (IRecipient)new Recipient(r)); }
        }

        public string[] RecipientsDisplayName
        {
            // Keeps only To recipients. When the display name is empty, the e-mail address is used
            // instead, so a recipient with no name but the address "a@b" yields "a@b".
            get { return Recipients.Where(r => r.Type == RecipientType.To).Select(r => string.IsNullOrEmpty(r.DisplayName) ? r.Email : r.DisplayName).ToArray(); }
        }

        public string[] CCEmailAddress { get { return Addresses(RecipientType.CC); } }
        public string[] BCCEmailAddress { get { return Addresses(RecipientType.BCC); } }
        /// <summary>
        /// With CC addresses "x@a" and "y@b" the result is "x@a; y@b". With no CC recipients it is
        /// an empty string.
        /// </summary>
        public string RecipientsCC { get { return string.Join("; ", CCEmailAddress); } }
        public string RecipientsBCC { get { return string.Join("; ", BCCEmailAddress); } }

        private string[] Addresses(RecipientType type)
        {
            return Recipients.Where(r => r.Type == type).Select(r => r.Email).ToArray();
        }

        /// <summary>
        /// Builds the whole attachment list on each call just to count it.
        /// </summary>
        public int AttachmentCount { get { return Attachments.Count; } }

        public List<IGenericAttachment> Attachments
        {
            // OfType keeps only the reader's Attachment entries and drops other kinds of entries
            // in its list. AttachmentCount counts the same filtered set.
            get { return m_msg.Attachments.OfType<Storage.Attachment>().Select(a => (IGenericAttachment)new Attachment(a)).ToList(); }
        }

        /// <summary>
        /// Writes the message as it was read (Outlook's format).
        /// </summary>
        public void Save(string path)
        {
            m_msg.Save(path);
        }

        public void Save(Stream fs, bool bNeedsAttachDelete, bool[] bLeaveInMessageArr)
        {
            m_msg.Save(fs);
        }

        public void Dispose()
        {
            m_msg.Dispose();
        }

        private class Recipient : IRecipient
        {
            private readonly Storage.Recipient m_recipient;

            public Recipient(Storage.Recipient recipient)
            {
                m_recipient = recipient;
            }

            public string DisplayName { get { return m_recipient.DisplayName; } }
            public string Email { get { return m_recipient.Email; } }

            public RecipientType Type
            {
                get
                {
                    // Recipient types other than To, Cc and Bcc become Unknown, so Addresses and
                    // RecipientsDisplayName never include them.
                    switch (m_recipient.Type)
                    {
                        case MsgReader.Outlook.RecipientType.To: return RecipientType.To;
                        case MsgReader.Outlook.RecipientType.Cc: return RecipientType.CC;
                        case MsgReader.Outlook.RecipientType.Bcc: return RecipientType.BCC;
                        default: return RecipientType.Unknown;
                    }
                }
            }
        }

        private class Attachment : IGenericAttachment
        {
            private readonly Storage.Attachment m_attachment;

            public Attachment(Storage.Attachment attachment)
            {
                m_attachment = attachment;
            }

            public string Filename { get { return m_attachment.FileName; } }
            public string ContentType { get { return m_attachment.MimeType; } }

            public void Save(string fileName)
            {
                // Writes the attachment's whole byte content in one call, and File.WriteAllBytes
                // replaces any existing file at that path.
                File.WriteAllBytes(fileName, m_attachment.Data);
            }
        }
    }
}
