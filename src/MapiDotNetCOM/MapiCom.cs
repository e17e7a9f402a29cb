/*
 * Exposes the Mapi mail class to COM clients: each override forwards its arguments straight to the
 * base class, so all mail behavior stays in Mapi. Because the class interface is suppressed, COM
 * callers reach these members only through IMapiCom, which declares the same seven members. The
 * nested My namespace adds a static accessor for the MySettings default instance.
 */
using MapiDotNet;
using System.Runtime.InteropServices;

namespace MapiDotNetCOM
{
    /// <summary>
    /// With ClassInterfaceType.None no class interface is generated, so a public member added here
    /// but not to IMapiCom stays unreachable from COM.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class MapiCom : Mapi,IMapiCom
    {
        /// <summary>
        /// Add a single To recipient.
        /// </summary>
        [ComVisible(true)]
        public override void AddToRecipient(string name, string email)
        {
            // Pure pass-through; name and email reach Mapi unchanged, with no checks at this
            // layer.
            base.AddToRecipient(name, email);
        }

        /// <summary>
        /// Add a single Cc recipient.
        /// </summary>
        [ComVisible(true)]
        public override void AddCcRecipient(string name, string email)
        {
            base.AddCcRecipient(name, email);
        }

        /// <summary>
        /// Add a single Bcc recipient.
        /// </summary>
        [ComVisible(true)]
        public override void AddBccRecipient(string name, string email)
        {
            base.AddBccRecipient(name, email);
        }

        /// <summary>
        /// The Body of the email
        /// </summary>
        public override string Body
        {
            // The property has no attribute of its own but is COM-visible through the class-level
            // ComVisible(true).
            get
            {
                return base.Body;
            }
            set
            {
                base.Body = value;
            }
        }

        /// <summary>
        /// The Subject of the email.
        /// </summary>
        public override string Subject
        {
            get
            {
                return base.Subject;
            }
            set
            {
                base.Subject = value;
            }
        }

        /// <summary>
        /// Add an attachment
        /// </summary>
        /// <param name="filename">A full path to the file.</param>
        [ComVisible(true)]
        public override void AddAttachment(string filename)
        {
            base.AddAttachment(filename);
        }
        
        /// <summary>
        /// Send the email
        /// </summary>
        [ComVisible(true)]
        public override void Send()
        {
            // Recipients, Subject, Body and attachments are all stored through the base object, so
            // they are set before Send is called.
            base.Send();
        }
    }

    namespace My {

        [global::Microsoft.VisualBasic.HideModuleNameAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::Microsoft.VisualBasic.CompilerServices.StandardModuleAttribute()]
        internal sealed class MySettingsProperty {

            [global::System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")]
            internal static global::MapiDotNetCOM.My.MySettings Settings {
                get {
                    // Every call returns the shared MySettings.Default instance rather than a new
                    // settings object.
                    return global::MapiDotNetCOM.My.MySettings.Default;
                }
            }
        }
    }

    /// <summary>
    /// MapiCom implements this interface implicitly, so each signature here must keep matching a
    /// public member of MapiCom.
    /// </summary>
    public interface IMapiCom
    {
        void AddToRecipient(string name, string email);
        void AddCcRecipient(string name, string email);
        void AddBccRecipient(string name, string email);
        string Body { get; set; }
        string Subject { get; set; }
        void AddAttachment(string filename);
        void Send();
    }
}
