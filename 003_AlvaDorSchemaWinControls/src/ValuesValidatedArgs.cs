using System.Windows.Forms;
using System.ComponentModel;
using AlvaDor.Schema.Client;

namespace AlvaDor.Schema.WinControls
{
    /// <summary>
    /// Provides data for Validating event.
    /// </summary>
    public class ValuesValidatedArgs : CancelEventArgs
    {
        #region Fields

        private DocumentClassBase _docClass;
        private Control.ControlCollection _controls;

        private string _value = string.Empty;

        #endregion

        #region Initialize/Dispose

        /// <summary>
        /// Initialize a new instance of <see cref="ValuesValidatedArgs"/> class.
        /// </summary>
        public ValuesValidatedArgs()
        {
        }

        /// <summary>
        /// Initialize a new instance of <see cref="ValuesValidatedArgs"/> class.
        /// </summary>
        /// <param name="dc">
        /// A <see cref="DocumentClassBase"/> object that presents the schema in 
        /// Perceptive Document Imaging Server.
        /// </param>
        /// <param name="controls">
        /// A <see cref="Control.ControlCollection"/> that contains the controls.
        /// </param>
        public ValuesValidatedArgs(DocumentClassBase dc, Control.ControlCollection controls)
        {
            // Both arguments are stored as given, and null is accepted.
            this._docClass = dc;
            this._controls = controls;
        }

        #endregion

        #region Methods/Properties/...

        #region Public

        /// <summary>
        /// This is the document type whose values are being validated. It is null when the
        /// parameterless constructor was used.
        /// </summary>
        public DocumentClassBase DocumentClass
        {
            get { return _docClass; }
            set { _docClass = value; }
        }

        /// <summary>
        /// These are the controls carried with the event for handlers to inspect. The inherited
        /// Cancel flag lets a handler reject the values.
        /// </summary>
        public Control.ControlCollection Controls
        {
            get { return _controls; }
            set { _controls = value; }
        }

        #endregion

        #endregion
    }
}
