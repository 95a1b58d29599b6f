/*
 * Provides a COM-visible Windows Forms user control that hosts the WPF task pane through an
 * ElementHost and forwards slide selection and panel refreshes to it. The first instance created
 * in the process also initializes the control module's UI thread. The DPI scale factor reported to
 * the control sets the pane's default width.
 */
namespace QualeNo {
    using NLog;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.Drawing;
    using System.Runtime.InteropServices;
    using System.Windows.Forms;
    using System.Windows.Forms.Integration;
    using QualeNo.Utilities;
    using RenriBex;

    /// <summary>
    /// Task pane hosting the WPF editing panel.
    /// </summary>
    [Guid("19B0E2E6-45DE-4859-869B-70528885E570")]
    [ProgId("_DraleZaWebAddin.TWATaskPane")]
    [ComVisible(true)]
    public class TWATaskPane : UserControl {
        private static Logger logger = LogManager.GetCurrentClassLogger();

        private QualeNo.Utilities.TWSelectedSlides currentSlides;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;
        private List<StandardCheckBox> chkAnswers = new List<StandardCheckBox>();
        /// <summary>
        /// Static, so only the first pane constructed runs the UI thread initialization.
        /// </summary>
        private static bool hasAutoUpdateRun = false;
        private System.Windows.Forms.Integration.ElementHost elementHost1;
        private UserInterface.TWTaskPaneWPF twTaskPaneWPF;
        private SizeF scaleFactor = new SizeF(1f, 1f);

        public TWATaskPane() {
            InitializeComponent();

            if(!hasAutoUpdateRun) {
                ControlModule.InitializeUIThread();
            }
            hasAutoUpdateRun = true;
        }

        /// <summary>
        /// Records the scale factor so that DefaultWidth follows the DPI scaling applied to the
        /// control.
        /// </summary>
        protected override void ScaleControl(SizeF factor, BoundsSpecified specified) {
            base.ScaleControl(factor, specified);
            scaleFactor = factor;
        }

        /// <summary>
        /// Handles the default width of the taskpane depending on screen scale.
        /// </summary>
        public float DefaultWidth {
            get {
                // The base width of 270 is scaled by DPI; for example, a factor of 1.5 gives 405.
                return scaleFactor.Width * 270;
            }
        }

        /// <summary>
        /// Sets the slide information for editing.
        /// </summary>
        /// <param name="slides"></param>
        internal void SetSlide(QualeNo.Utilities.TWSelectedSlides slides) {
            // The hosted WPF panel does the editing; this control only relays the selection and
            // refresh calls to it.
            twTaskPaneWPF.SetSlide(slides);
        }

        public void UpdatePanel() {
            twTaskPaneWPF.UpdatePanel();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing) {
            // Only managed disposal releases the designer container.
            if(disposing) {
                if(components != null) {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(TWATaskPane));
            this.elementHost1 = new System.Windows.Forms.Integration.ElementHost();
            this.twTaskPaneWPF = new QualeNo.UserInterface.TWTaskPaneWPF();
            this.SuspendLayout();
            // 
            // elementHost1
            // 
            resources.ApplyResources(this.elementHost1, "elementHost1");
            this.elementHost1.Name = "elementHost1";
            this.elementHost1.Child = this.twTaskPaneWPF;
            // 
            // TWATaskPane
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.elementHost1);
            this.Name = "TWATaskPane";
            this.ResumeLayout(false);

        }
        #endregion
    }
}
