/*
 * Edits a NetworkCredential property through a modal CredentialEditorDialog. A stored credential
 * is decrypted into the dialog, and whatever credential the dialog holds once it closes is
 * encrypted and returned as the new value. If the dialog holds none, or any step throws, the value
 * passed in comes back unchanged.
 */
using System;
using System.Net;
using AlvaDor.Schema.Client;
using System.Drawing.Design;
using System.Windows.Forms.Design;

namespace AlvaDor.Schema.WinControls
{
    public class CredentialEditor : UITypeEditor
    {
        public override object EditValue(System.ComponentModel.ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            try
            {
                object ret = value;
                NetworkCredential cred = null ;
                CredentialEditorDialog dialog = new CredentialEditorDialog();

                if (value is NetworkCredential)
                {
                    cred = (NetworkCredential)value;
                    // This is a reference comparison, so only the exact DefaultNetworkCredentials
                    // object is kept out of the dialog and away from DecryptCredentials.
                    if (cred != System.Net.CredentialCache.DefaultNetworkCredentials)
                        dialog.Credentials = Encryption.DecryptCredentials(cred);
                }
                dialog.ShowDialog();
                dialog.Dispose();
                if(dialog.Credentials != null)
                    return Encryption.EncryptCredentials(dialog.Credentials);
                
                return ret;
            }
            catch
            {   // A failure keeps the configured credential.
                return value;
            }

        }

        public override UITypeEditorEditStyle GetEditStyle(System.ComponentModel.ITypeDescriptorContext context)
        {
            if (context != null && context.Instance != null)
            {
                return UITypeEditorEditStyle.Modal;
            }
            return base.GetEditStyle(context);
        }


    }
}
