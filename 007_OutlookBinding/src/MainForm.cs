/*
 * Hosts a COutlookManager in a Windows Forms window and reports Outlook state changes in message
 * boxes. The manager is created in the Load handler, with the shared manual-reset exit event
 * passed to it. Its SignalOutlookState event is routed to OutlookStateChanged. Disposing the form
 * sets that event before it disposes the manager.
 */
#region Using Directives

using System;

using System.Threading;
using System.ComponentModel;
using System.Diagnostics;

using System.Windows.Forms;

using Microsoft.VisualBasic;

using OutlookManagement;

#endregion


namespace OutlookBinding
{
	public class MainForm : System.Windows.Forms.Form
	{
        [STAThread]
        public static void Main()
		{
			Application.Run(new MainForm());
		}

		#region Form Member Data

		/// <summary>
		/// Static and created unsignalled, so all MainForm instances share one event, and once set
		/// it stays set until reset.
		/// </summary>
		protected static System.Threading.ManualResetEvent	m_exitEvent	= new System.Threading.ManualResetEvent(false);

        protected COutlookManager	m_om;
		#endregion

        #region Component Designer generated code

        private System.ComponentModel.IContainer components = null;

		#endregion

        #region Constructor and Destructor
		public MainForm()
		{
			// Required for Windows Form Designer support
			InitializeComponent();

            this.Load +=new EventHandler(this.MainForm_Load);
        }


        protected override void Dispose(bool disposing)
		{
			// Set before m_om is disposed, so the exit signal is raised ahead of the manager's
			// disposal.
			m_exitEvent.Set();

			// m_om is still null if the form is disposed before Load has run.
			if (m_om != null)
				m_om.Dispose();

			// Clean up any components being used.
			if (disposing)
			{
				if (components != null)
                    components.Dispose();
			}

			base.Dispose(disposing);
        }

		#endregion

		#region Initialisation
		[DebuggerStepThrough()]
		private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			//
            // MainForm
            //
            this.Text = "Form1";
		}
		#endregion

        protected void MainForm_Load(object sender, System.EventArgs e)
        {
            m_om = new COutlookManager(m_exitEvent);

            m_om.SignalOutlookState += new COutlookManager.SignalOutlookStateEventHandler(this.OutlookStateChanged);
        }

        protected void OutlookStateChanged(object sender, COutlookManager.OutlookState nState)
        {
            // States other than these three are ignored.
            switch (nState)
            {
                case COutlookManager.OutlookState.Running:
                    Interaction.MsgBox("Running", MsgBoxStyle.OkOnly, null);
                    break;
                case COutlookManager.OutlookState.Stopped:
                    Interaction.MsgBox("Stopped", MsgBoxStyle.OkOnly, null);
                    break;
                case COutlookManager.OutlookState.NewMail:
                    // Starts as the default value and is passed by ref to GetNewMailDetails, which
                    // can overwrite it before its subject is shown.
                    COutlook.MailDetails mail = default(COutlook.MailDetails);

                    m_om.GetOutlook.GetNewMailDetails(ref mail);

                    Interaction.MsgBox("New mail received: " +mail.m_strSubject, MsgBoxStyle.OkOnly, null);
                    break;
            }               
        }    
    }
}	
