// Stand-in for the paid Rebex library (not to be had here), written from its callers in 004_RenroLin:
// the mail message, its headers, addresses, attachments and linked resources, as live views over a
// MimeKit MimeMessage, which does the MIME parsing and writing.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using MimeKit;
using MimeKit.Cryptography;
using Rebex.Mime;
using Rebex.Mime.Headers;

namespace Rebex.Mime
{
    /// <summary>Parser options of a message. MimeKit always parses leniently, so they are kept only.</summary>
    [Flags]
    public enum MimeOptions : long { None = 0, DoNotPreloadAttachments = 0x40000000 }

    /// <summary>
    /// Wraps a MimeKit message by reference rather than copying it: headers, address lists,
    /// attachments and linked resources are thin objects over the MimeKit lists, so their reads and
    /// writes reach the message at once. Setting BodyText or BodyHtml, or adding an attachment,
    /// builds the whole body anew through MimeKit's BodyBuilder from the current text, HTML, linked
    /// resources and attachments.
    /// </summary>
    public class MimeUnparsableHeaderEventArgs : EventArgs
    {
        public bool Ignore { get; set; }
        public string Name { get; internal set; }
        public string Raw { get; internal set; }
        public Exception Error { get; internal set; }
        public string Status { get; internal set; }
    }

    public class MimeHeader
    {
        internal readonly Header Header;
        internal MimeHeader(Header header) { Header = header; }
        public MimeHeader(string name, string value) { Header = new Header(name, value); }

        public string Name { get { return Header.Field; } }

        /// <summary>The header's value as it stands in the message (folding kept, no trailing line end).</summary>
        public string Raw { get { return Encoding.UTF8.GetString(Header.RawValue).Trim(); } }
    }

    public class MimeHeaderCollection : IEnumerable<MimeHeader>
    {
        private readonly HeaderList mList;
        internal MimeHeaderCollection(HeaderList list) { mList = list; }

        public int Count { get { return mList.Count; } }
        public MimeHeader this[int index] { get { return new MimeHeader(mList[index]); } }

        /// <summary>The first header of that name, or null.</summary>
        public MimeHeader this[string name]
        {
            get
            {
                int i = mList.IndexOf(name);
                return i < 0 ? null : new MimeHeader(mList[i]);
            }
        }

        public void Add(string name, string value) { mList.Add(name, value); }
        public void Add(MimeHeader header) { mList.Add(header.Header); }
        public void Insert(int index, string name, string value) { mList.Insert(index, name, value); }
        public void Remove(MimeHeader header) { mList.Remove(header.Header); }
        public void RemoveAt(int index) { mList.RemoveAt(index); }

        /// <summary>Removes every header of that name and returns how many there were.</summary>
        public int Remove(string name)
        {
            int n = mList.Count(h => string.Equals(h.Field, name, StringComparison.OrdinalIgnoreCase));
            mList.RemoveAll(name);
            return n;
        }

        public IEnumerator<MimeHeader> GetEnumerator() { return mList.Select(h => new MimeHeader(h)).ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    /// <summary>A MIME entity loaded from a stream.</summary>
    public class MimeMessage
    {
        internal MimeKit.MimeMessage Mime = new MimeKit.MimeMessage();
        public MimeOptions Options { get; set; }
        public void Load(Stream input) { Mime = MimeKit.MimeMessage.Load(input); }
    }
}

namespace Rebex.Mime.Headers
{
    public class MailAddress
    {
        internal readonly MailboxAddress Mailbox;
        internal MailAddress(MailboxAddress mailbox) { Mailbox = mailbox; }
        public MailAddress(string address, string displayName) { Mailbox = new MailboxAddress(displayName ?? string.Empty, address); }

        public string Address { get { return Mailbox.Address; } }
        public string DisplayName { get { return Mailbox.Name ?? string.Empty; } }
        public string Host { get { return Mailbox.Domain; } }
        public string User { get { return Mailbox.LocalPart; } }
        public override string ToString() { return Mailbox.ToString(); }
    }

    public class MailAddressCollection : IEnumerable<MailAddress>
    {
        internal readonly InternetAddressList List;
        internal MailAddressCollection(InternetAddressList list) { List = list; }

        public static implicit operator MailAddressCollection(string addresses)
        {
            return new MailAddressCollection(InternetAddressList.Parse(addresses));
        }

        public int Count { get { return List.Mailboxes.Count(); } }

        public MailAddress this[int index]
        {
            get { return new MailAddress(List.Mailboxes.ElementAt(index)); }
            set
            {
                var old = List.Mailboxes.ElementAt(index);
                int i = List.IndexOf(old);
                if (i >= 0) { List[i] = value.Mailbox; return; }
                foreach (var group in List.OfType<GroupAddress>())
                {
                    i = group.Members.IndexOf(old);
                    if (i >= 0) group.Members[i] = value.Mailbox;
                }
            }
        }

        /// <summary>Adds the address or comma-separated addresses of the text (none for an empty text).</summary>
        public void Add(string addresses) { if (!string.IsNullOrWhiteSpace(addresses)) List.AddRange(InternetAddressList.Parse(addresses)); }

        public IEnumerator<MailAddress> GetEnumerator() { return List.Mailboxes.Select(m => new MailAddress(m)).ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }

    public class ContentType
    {
        private readonly MimeKit.ContentType mType;
        internal ContentType(MimeKit.ContentType type) { mType = type; }

        /// <summary>type/subtype, e.g. text/html.</summary>
        public string MediaType { get { return mType.MimeType; } }
        public MimeParameterList Parameters { get { return new MimeParameterList(mType.Parameters); } }
    }

    public class MimeParameterList
    {
        private readonly ParameterList mList;
        internal MimeParameterList(ParameterList list) { mList = list; }
        public string this[string name] { get { string v; return mList.TryGetValue(name, out v) ? v : null; } }
    }

    public class ContentDisposition
    {
        private readonly MimeKit.ContentDisposition mDisposition;
        internal ContentDisposition(MimeKit.ContentDisposition disposition) { mDisposition = disposition; }
        public string FileName { get { return mDisposition.FileName; } }
    }
}

namespace Rebex.Mail
{
    public enum MailFormat { Mime = 0 }

    /// <summary>A mail message: a live view over a MimeKit message.</summary>
    public class MailMessage
    {
        internal MimeKit.MimeMessage Mime;

        public MailMessage() { Mime = new MimeKit.MimeMessage(); }
        internal MailMessage(MimeKit.MimeMessage mime) { Mime = mime; }

        /// <summary>MimeKit reads every header leniently and reports none as unparsable, so this is not raised.</summary>
#pragma warning disable CS0067
        public event EventHandler<MimeUnparsableHeaderEventArgs> UnparsableHeader;
#pragma warning restore CS0067

        public MimeOptions Options { get; set; }
        public string EnvelopeId { get; set; }

        public void Load(Stream input) { Mime = MimeKit.MimeMessage.Load(input); }
        public void Load(string fileName) { Mime = MimeKit.MimeMessage.Load(fileName); }
        public void Save(Stream output) { Mime.WriteTo(output); }
        public void Save(string fileName) { Mime.WriteTo(fileName); }
        public void Save(string fileName, MailFormat format) { Mime.WriteTo(fileName); }

        public MimeHeaderCollection Headers { get { return new MimeHeaderCollection(Mime.Headers); } }

        /// <summary>The Message-ID in angle brackets, or null.</summary>
        public string MessageId { get { return string.IsNullOrEmpty(Mime.MessageId) ? null : "<" + Mime.MessageId + ">"; } }

        public DateTimeOffset? Date { get { return Mime.Headers.Contains(HeaderId.Date) ? Mime.Date : (DateTimeOffset?)null; } }

        public string Subject { get { return Mime.Subject; } set { Mime.Subject = value; } }

        public MailAddressCollection From { get { return new MailAddressCollection(Mime.From); } set { Replace(Mime.From, value); } }
        public MailAddressCollection To { get { return new MailAddressCollection(Mime.To); } set { Replace(Mime.To, value); } }
        public MailAddressCollection CC { get { return new MailAddressCollection(Mime.Cc); } set { Replace(Mime.Cc, value); } }
        public MailAddressCollection ReplyTo { get { return new MailAddressCollection(Mime.ReplyTo); } set { Replace(Mime.ReplyTo, value); } }

        private static void Replace(InternetAddressList target, MailAddressCollection value)
        {
            var items = value == null ? new List<InternetAddress>() : value.List.ToList();
            target.Clear();
            target.AddRange(items);
        }

        public MailAddress Sender
        {
            get { return Mime.Sender == null ? null : new MailAddress(Mime.Sender); }
            set { Mime.Sender = value == null ? null : value.Mailbox; }
        }

        public bool HasBodyText { get { return Mime.TextBody != null; } }
        public string BodyText { get { return Mime.TextBody; } set { Rebuild(value, Mime.HtmlBody, null); } }
        public bool HasBodyHtml { get { return Mime.HtmlBody != null; } }
        public string BodyHtml { get { return Mime.HtmlBody; } set { Rebuild(Mime.TextBody, value, null); } }

        public bool IsSigned { get { return Mime.Body is MultipartSigned || (Mime.Body is ApplicationPkcs7Mime && ((ApplicationPkcs7Mime)Mime.Body).SecureMimeType == SecureMimeType.SignedData); } }
        public bool IsEncrypted { get { return Mime.Body is MultipartEncrypted || (Mime.Body is ApplicationPkcs7Mime && ((ApplicationPkcs7Mime)Mime.Body).SecureMimeType == SecureMimeType.EnvelopedData); } }

        public AttachmentCollection Attachments { get { return new AttachmentCollection(this); } }
        public LinkedResourceCollection Resources { get { return new LinkedResourceCollection(RelatedParts()); } }

        // the parts of a multipart/related body other than its root (the HTML text)
        internal List<MimeEntity> RelatedParts()
        {
            var related = FindRelated(Mime.Body);
            return related == null ? new List<MimeEntity>() : related.Where(e => e != related.Root).ToList();
        }

        private static MultipartRelated FindRelated(MimeEntity entity)
        {
            if (entity is MultipartRelated) return (MultipartRelated)entity;
            var multipart = entity as Multipart;
            if (multipart == null) return null;
            foreach (var child in multipart)
            {
                var found = FindRelated(child);
                if (found != null) return found;
            }
            return null;
        }

        // sets the body anew from text, HTML, the linked resources and the attachments (plus one to add)
        internal void Rebuild(string text, string html, MimeEntity add)
        {
            var builder = new BodyBuilder { TextBody = text, HtmlBody = html };
            foreach (var resource in RelatedParts()) builder.LinkedResources.Add(resource);
            foreach (var attachment in Mime.Attachments.ToList()) builder.Attachments.Add(attachment);
            if (add != null) builder.Attachments.Add(add);
            Mime.Body = builder.ToMessageBody();
        }
    }

    public class Attachment
    {
        internal MimeEntity Entity;
        internal Attachment(MimeEntity entity) { Entity = entity; }

        public Attachment() : this(new byte[0], null) { }

        public Attachment(byte[] data, string fileName)
        {
            var part = new MimePart(fileName == null ? "application/octet-stream" : MimeTypes.GetMimeType(fileName))
            {
                Content = new MimeContent(new MemoryStream(data)),
                ContentDisposition = new MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment),
                ContentTransferEncoding = ContentEncoding.Base64,
            };
            if (fileName != null) part.FileName = fileName;
            Entity = part;
        }

        /// <summary>A whole message as a message/rfc822 attachment.</summary>
        public Attachment(MailMessage message)
        {
            Entity = new MessagePart { Message = message.Mime, ContentDisposition = new MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment) };
        }

        public void SetContent(string content, string mediaType)
        {
            var old = FileName;
            var part = new MimePart(mediaType)
            {
                Content = new MimeContent(new MemoryStream(Encoding.UTF8.GetBytes(content))),
                ContentDisposition = new MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment),
                ContentTransferEncoding = ContentEncoding.Base64,
            };
            if (old != null) part.FileName = old;
            Entity = part;
        }

        public string FileName
        {
            get { return Entity.ContentDisposition != null && Entity.ContentDisposition.FileName != null ? Entity.ContentDisposition.FileName : Entity.ContentType.Name; }
            set
            {
                if (Entity.ContentDisposition == null) Entity.ContentDisposition = new MimeKit.ContentDisposition(MimeKit.ContentDisposition.Attachment);
                Entity.ContentDisposition.FileName = value;
                Entity.ContentType.Name = value;
            }
        }

        /// <summary>The file name, or for an attached message its subject.</summary>
        public string DisplayName
        {
            get { return FileName ?? (ContentMessage == null ? string.Empty : ContentMessage.Subject); }
        }

        public Rebex.Mime.Headers.ContentType ContentType { get { return new Rebex.Mime.Headers.ContentType(Entity.ContentType); } }

        public MailMessage ContentMessage
        {
            get
            {
                var part = Entity as MessagePart;
                return part == null || part.Message == null ? null : new MailMessage(part.Message);
            }
        }
    }

    public class AttachmentCollection
    {
        private readonly MailMessage mMessage;
        internal AttachmentCollection(MailMessage message) { mMessage = message; }

        public int Count { get { return mMessage.Mime.Attachments.Count(); } }
        public Attachment this[int index] { get { return new Attachment(mMessage.Mime.Attachments.ElementAt(index)); } }
        public void Add(Attachment attachment) { mMessage.Rebuild(mMessage.Mime.TextBody, mMessage.Mime.HtmlBody, attachment.Entity); }
    }

    public class LinkedResource
    {
        private readonly MimeEntity mEntity;
        internal LinkedResource(MimeEntity entity) { mEntity = entity; }

        public Rebex.Mime.Headers.ContentDisposition ContentDisposition
        {
            get { return mEntity.ContentDisposition == null ? null : new Rebex.Mime.Headers.ContentDisposition(mEntity.ContentDisposition); }
        }
        public Rebex.Mime.Headers.ContentType ContentType { get { return new Rebex.Mime.Headers.ContentType(mEntity.ContentType); } }
    }

    public class LinkedResourceCollection
    {
        private readonly List<MimeEntity> mParts;
        internal LinkedResourceCollection(List<MimeEntity> parts) { mParts = parts; }
        public int Count { get { return mParts.Count; } }
        public LinkedResource this[int index] { get { return new LinkedResource(mParts[index]); } }
    }
}
