namespace WebLinkControls
{
    using System;
    using System.Collections.Generic;
    using System.Net.Mail;

    /// <summary>
    /// Provides a consistent interface to email messages, regardless of the underlying implementation.
    /// </summary>
    public interface IEmail : IDisposable
    {
        /// <summary>
        /// The BCC recipients.
        /// </summary>
        string[] BCCEmailAddress { get; }

        /// <summary>
        /// The CC recipients
        /// </summary>
        string[] CCEmailAddress { get; }

        /// <summary>
        /// The FROM sender.
        /// </summary>
        string From { get; }

        /// <summary>
        /// The email address of the sender
        /// </summary>
        string FromEmail { get; }

        /// <summary>
        /// On Exchange, the To recipient.
        /// On other mail systems, the email address of the current user.
        /// </summary>
        string ReceivedByEmail { get; }

        /// <summary>
        /// All email recipients. Chiefly, includes TO and CC recipients.
        /// </summary>
        IEnumerable<IRecipient> Recipients { get; }

        /// <summary>
        /// The BCC recipients specified in the email header.
        /// </summary>
        string RecipientsBCC { get; }

        /// <summary>
        /// The CC recipients specified in the email header.
        /// </summary>
        string RecipientsCC { get; }

        /// <summary>
        /// The subject of the email.
        /// </summary>
        string Subject { get; }

        /// <summary>
        /// The time the email was received
        /// </summary>
        DateTime TimeReceived { get; }

        /// <summary>
        /// The time the email was sent
        /// </summary>
        DateTime TimeSent { get; }

        /// <summary>
        /// The email's X-Priority. 0, 1, or 2.
        /// </summary>
        string XPriority { get; }

        /// <summary>
        /// Saves the email to the specified path as an EML file.
        /// </summary>
        void Save(string path);

        /// <summary>
        /// Saves the email to the provided stream.
        /// </summary>
        void Save(System.IO.Stream fs, bool bNeedsAttachDelete, bool[] bLeaveInMessageArr);

        /// <summary>
        /// The number of attachments.
        /// </summary>
        /// <remarks>
        /// Some mail implementations will not include inline attachments in this count.
        /// </remarks>
        int AttachmentCount { get; }

        /// <summary>
        /// The attachmnets
        /// </summary>
        /// <remarks>
        /// Some mail implementations will not include inline attachments in this list.
        /// </remarks>
        List<IGenericAttachment> Attachments { get; }
    }

    /// <summary>
    /// A file attached to an email.
    /// </summary>
    public interface IGenericAttachment
    {
        /// <summary>
        /// The name of the file
        /// </summary>
        string Filename { get; }

        /// <summary>
        /// The Content-Type of the attachment
        /// </summary>
        string ContentType { get; }

        /// <summary>
        /// Saves the attachment to a file
        /// </summary>
        /// <param name="fileName">Path for the saved attachment</param>
        void Save(string fileName);
    }

    /// <summary>
    /// An email recipient.
    /// </summary>
    public interface IRecipient
    {
        /// <summary>
        /// The name of the recipient. May be blank.
        /// </summary>
        string DisplayName { get; }

        /// <summary>
        /// The email address of the recipient.
        /// </summary>
        string Email { get; }

        /// <summary>
        /// The type of recipient. TO, CC, BCC, or Unknown.
        /// </summary>
        RecipientType Type { get; }
    }

    /// <summary>
    /// The types of recipients associated with an email message.
    /// </summary>
    public enum RecipientType
    {
        /// <summary>
        /// To recipient.
        /// </summary>
        To,

        /// <summary>
        /// CC recipient.
        /// </summary>
        CC,

        /// <summary>
        /// BCC recipient.
        /// </summary>
        BCC,

        /// <summary>
        /// Unknown type recipient.
        /// </summary>
        Unknown
    }
}
