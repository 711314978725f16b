/*
 * Runs a Windows Forms sample that opens a contactless card reader, pauses or resumes it, shows
 * library and reader information, and on each timer tick polls for type B and then type A cards,
 * logging what it finds. Two flags, ReaderActive and ReaderPaused, are shared by every handler:
 * they decide what the buttons do, whether information can be read and whether polling runs.
 * Status turns the flags into button captions and must run after each change to them. Dialog
 * appends every message or error to the multiline text box.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace SproxTool
{
    public class fMain : System.Windows.Forms.Form
    {
        /// <summary>
        /// Becomes true only after ReaderOpen returns 0, and is cleared when the reader is closed.
        /// </summary>
        private bool ReaderActive = false;
        /// <summary>
        /// Becomes true only after ReaderDeactivate succeeds; opening or closing the reader always
        /// clears it.
        /// </summary>
        private bool ReaderPaused = false;
        private System.Windows.Forms.TextBox eStatus;
        private System.Windows.Forms.Button btnOpenClose;
        private System.Windows.Forms.Button btnPauseResume;
        private System.Windows.Forms.Button btnInfos;
        private System.Windows.Forms.TextBox mDialog;
        private System.Windows.Forms.Button btnClear;
        private System.Windows.Forms.Timer tmrWork;
        private System.Windows.Forms.CheckBox cbPolling;
        private System.Windows.Forms.CheckBox cbTCL;
        private System.Windows.Forms.PictureBox branded;
        private System.Windows.Forms.Label lbDesc;
        private System.Windows.Forms.PictureBox header;

        public fMain()
        {
            //
            // Requis pour la prise en charge du Concepteur Windows Forms
            //
            InitializeComponent();
        }

        /// <summary>
        /// Nettoyage des ressources utilisées.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            base.Dispose( disposing );
        }

        #region Code généré par le Concepteur Windows Form
        /// <summary>
        /// Méthode requise pour la prise en charge du concepteur - ne modifiez pas
        /// le contenu de cette méthode avec l'éditeur de code.
        /// </summary>
        private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(fMain));
			this.eStatus = new System.Windows.Forms.TextBox();
			this.btnOpenClose = new System.Windows.Forms.Button();
			this.btnPauseResume = new System.Windows.Forms.Button();
			this.btnInfos = new System.Windows.Forms.Button();
			this.mDialog = new System.Windows.Forms.TextBox();
			this.btnClear = new System.Windows.Forms.Button();
			this.cbPolling = new System.Windows.Forms.CheckBox();
			this.cbTCL = new System.Windows.Forms.CheckBox();
			this.tmrWork = new System.Windows.Forms.Timer();
			this.header = new System.Windows.Forms.PictureBox();
			this.branded = new System.Windows.Forms.PictureBox();
			this.lbDesc = new System.Windows.Forms.Label();

			// eStatus
			this.eStatus.BackColor = System.Drawing.SystemColors.Control;
			this.eStatus.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold | System.Drawing.FontStyle.Italic);
			this.eStatus.Location = new System.Drawing.Point(-1, 248);
			this.eStatus.ReadOnly = true;
			this.eStatus.Size = new System.Drawing.Size(168, 19);

			// btnOpenClose
			this.btnOpenClose.Location = new System.Drawing.Point(3, 31);
			this.btnOpenClose.Size = new System.Drawing.Size(52, 22);
			this.btnOpenClose.Text = "Open";
			this.btnOpenClose.Click += new System.EventHandler(this.btnOpenClose_Click);

			// btnPauseResume
			this.btnPauseResume.Enabled = false;
			this.btnPauseResume.Location = new System.Drawing.Point(59, 31);
			this.btnPauseResume.Size = new System.Drawing.Size(52, 22);
			this.btnPauseResume.Text = "Pause";
			this.btnPauseResume.Click += new System.EventHandler(this.btnPauseResume_Click);

			// btnInfos
			this.btnInfos.Location = new System.Drawing.Point(115, 31);
			this.btnInfos.Size = new System.Drawing.Size(52, 22);
			this.btnInfos.Text = "Infos";
			this.btnInfos.Click += new System.EventHandler(this.btnInfos_Click);

			// mDialog
			this.mDialog.Location = new System.Drawing.Point(-1, 55);
			this.mDialog.Multiline = true;
			this.mDialog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical;
			this.mDialog.Size = new System.Drawing.Size(236, 144);

			// btnClear
			this.btnClear.Location = new System.Drawing.Point(171, 31);
			this.btnClear.Size = new System.Drawing.Size(60, 22);
			this.btnClear.Text = "Clear";
			this.btnClear.Click += new System.EventHandler(this.btnClear_Click);

			// cbPolling
			this.cbPolling.Location = new System.Drawing.Point(3, 203);
			this.cbPolling.Size = new System.Drawing.Size(67, 20);
			this.cbPolling.Text = "Polling";

			// cbTCL
			this.cbTCL.Location = new System.Drawing.Point(155, 203);
			this.cbTCL.Size = new System.Drawing.Size(76, 20);
			this.cbTCL.Text = "T=CL";

			// tmrWork
			this.tmrWork.Enabled = true;
			this.tmrWork.Tick += new System.EventHandler(this.tmrWork_Tick);

			// header
			this.header.Image = (System.Drawing.Image)(resources.GetObject("header.Image"));
			this.header.Location = new System.Drawing.Point(0, 0);
			this.header.Size = new System.Drawing.Size(240, 30);

			// branded
			this.branded.Image = (System.Drawing.Image)(resources.GetObject("branded.Image"));
			this.branded.Location = new System.Drawing.Point(167, 237);
			this.branded.Size = new System.Drawing.Size(67, 30);

			// lbDesc
			this.lbDesc.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Bold);
			this.lbDesc.ForeColor = System.Drawing.Color.FromArgb(((System.Byte)(217)), ((System.Byte)(9)), ((System.Byte)(27)));
			this.lbDesc.Location = new System.Drawing.Point(0, 221);
			this.lbDesc.Size = new System.Drawing.Size(232, 16);
			this.lbDesc.Text = "SpringProx SDK sample";
			this.lbDesc.TextAlign = System.Drawing.ContentAlignment.TopCenter;

			// fMain
			this.BackColor = System.Drawing.Color.FromArgb(((System.Byte)(255)), ((System.Byte)(255)), ((System.Byte)(255)));
			this.ClientSize = new System.Drawing.Size(234, 270);
			this.Controls.Add(this.branded);
			this.Controls.Add(this.cbTCL);
			this.Controls.Add(this.cbPolling);
			this.Controls.Add(this.btnClear);
			this.Controls.Add(this.mDialog);
			this.Controls.Add(this.btnInfos);
			this.Controls.Add(this.btnPauseResume);
			this.Controls.Add(this.btnOpenClose);
			this.Controls.Add(this.lbDesc);
			this.Controls.Add(this.eStatus);
			this.Controls.Add(this.header);
			this.Icon = (System.Drawing.Icon)(resources.GetObject("$this.Icon"));
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Text = "SproxTool Sample App.";
			this.Closed += new System.EventHandler(this.fMain_Closed);
		}
        #endregion

        /// <summary>
        /// Point d'entrée principal de l'application.
        /// </summary>
        static void Main()
        {
            Application.Run(new fMain());
        }

		/// <summary>
		/// Closes the reader only when it was opened; otherwise closing the form does nothing here.
		/// </summary>
		private void fMain_Closed(object sender, System.EventArgs e) {
			// Close reader if opened
			if (this.ReaderActive)
				SpringProxAPI.SPROX.ReaderClose();
		}

		/// <summary>
		/// Writes the message line when it is non-empty, then the library's text for a nonzero rc.
		/// If neither is written, "Error !" is printed, so Dialog(null, 0) shows "Error !" while
		/// Dialog("ID :", rc) can print both lines.
		/// </summary>
		private void Dialog(string msg, short rc) {
			bool foundMsg = false;

			if ((msg != null) && (!msg.Equals(""))) {
				this.mDialog.Text += (msg + "\r\n");
				foundMsg = true;
			}

			if (rc != 0) {
				this.mDialog.Text += (SpringProxAPI.SPROX.GetErrorMessage(rc) + "\r\n");
				foundMsg = true;
			}

			if (!foundMsg)
				this.mDialog.Text += "Error !\r\n";
		}

		/// <summary>
		/// Pause is disabled whenever the reader is not active, so it cannot be clicked before a
		/// successful open.
		/// </summary>
		private void Status() {
			// Update buttons
			if (this.ReaderActive)
				this.btnOpenClose.Text = "Close";
			else
				this.btnOpenClose.Text = "Open";

			if (this.ReaderPaused)
				this.btnPauseResume.Text = "Resume";
			else
				this.btnPauseResume.Text = "Pause";

			this.btnPauseResume.Enabled = this.ReaderActive;
		}

		private void btnOpenClose_Click(object sender, System.EventArgs e) {
			short rc;

			// The "Closed" line is logged before ReaderClose is called, and the result of that
			// call is not checked.
			if (this.ReaderActive) {
				this.Dialog("Closed", 0);
				SpringProxAPI.SPROX.ReaderClose();
				this.ReaderActive = false;
			}
			else {
				this.Dialog("Opening...", 0);
				rc = SpringProxAPI.SPROX.ReaderOpen(null);
				if (rc == 0) {
					this.Dialog("Opened", 0);
					this.ReaderActive = true;
					// Switch the RF field ON
					SpringProxAPI.SPROX.ControlRF(0x01);
				}
				else
					this.Dialog(null, rc);
			}

			// Cleared in every branch, including a failed open, so the Pause caption is reset.
			this.ReaderPaused = false;

			// Update buttons
			this.Status();
		}

		private void btnPauseResume_Click(object sender, System.EventArgs e) {
			short rc;

			// If activation or deactivation fails, the flag is left unchanged, so the caption
			// stays the same and the next click retries the same action.
			if (this.ReaderPaused) {
				this.Dialog("Resuming...", 0);
				rc = SpringProxAPI.SPROX.ReaderActivate();
				if (rc == 0)
					this.ReaderPaused = false;
				else
					this.Dialog(null, rc);
			}
			else {
				this.Dialog("Pausing...", 0);
				rc = SpringProxAPI.SPROX.ReaderDeactivate();
				if (rc == 0)
					this.ReaderPaused = true;
				else
					this.Dialog(null, rc);
			}

			// Update buttons
			this.Status();
		}

		/// <summary>
		/// Gives two uppercase hex digits for each of the first len bytes. For example, {0x12,
		/// 0xAB} gives "12AB", or "AB12" when reversed. A len of 0 gives "", and len must not
		/// exceed src.Length.
		/// </summary>
		private string ToHex(byte[] src, int len, bool reverse) {
			string s = "";
			int i;
			if (reverse) {
				for (i = (len-1); i >= 0; i--)
					s += String.Format("{0:X02}", src[i]);
			}
			else {
				for (i = 0; i < len; i++)
					s += String.Format("{0:X02}", src[i]);
			}
			return s;
		}

		private string ToHex(byte[] src, int len) {
			return this.ToHex(src, len, false);
		}

		private void btnInfos_Click(object sender, System.EventArgs e) {
			short rc;
			byte[] UID = new byte[4];
			byte[] MFIDIC = new byte[5];

			// Show library version
			this.Dialog("Library :", 0);
			this.Dialog(SpringProxAPI.SPROX.GetLibrary(), 0);
			// A single space line separates the sections in the log.
			this.Dialog(" ", 0);

			// Get reader infos if already open and not paused
			if (this.ReaderActive && !this.ReaderPaused) {
				this.Dialog("Comm. device :", 0);
				this.Dialog(SpringProxAPI.SPROX.ReaderGetDevice(), 0);
				this.Dialog(" ", 0);

				this.Dialog("Firmware :", 0);
				this.Dialog(SpringProxAPI.SPROX.ReaderGetFirmware(), 0);
				this.Dialog(" ", 0);

				// Get reader ID
				rc = SpringProxAPI.SPROX.ReaderGetRc500Id(MFIDIC, UID);
				// The label is always printed, and the error text is added after it when rc is
				// nonzero.
				this.Dialog("ID :", rc);
				if (rc == 0) {
					// Both buffers are printed at their full declared sizes of 5 and 4 bytes.
					this.Dialog(this.ToHex(MFIDIC, 5) + " " + this.ToHex(UID, 4), 0);
				}
			}
		}

		private void btnClear_Click(object sender, System.EventArgs e) {
			this.mDialog.Text = "";
		}

		private void tmrWork_Tick(object sender, System.EventArgs e) {
			short rc;
			byte[] ATQA = new byte[2];
			byte[] INFO = new byte[5+6];
			byte[] UID = new byte[12];
			byte[] SAK = new byte[1];
			byte[] ATS = new byte[32];
			byte len;

			if (this.ReaderActive && !this.ReaderPaused) {
				this.tmrWork.Enabled = false;

				// With Polling unchecked, a tick only turns the timer off and back on.
				if (this.cbPolling.Checked) {
					// Polling card B
					rc = SpringProxAPI.SPROX.B_SelectIdle(0x00, INFO);
					if (rc == 0) {
						this.Dialog("Type B card :", 0);
						this.Dialog(this.ToHex(INFO, 11), 0);

						if (this.cbTCL.Checked) {
							// The bit tested in INFO decides whether a T=CL attribute is
							// attempted. In every other case the card is halted, so it is released
							// before type A polling.
							if ((INFO[9] & 0x01) != 0) {
								rc = SpringProxAPI.SPROX.TclB_Attrib(INFO, 0xFF);
								if (rc == 0)
									this.Dialog("T=CL OK", 0);

								// Deselect is sent even when the attribute step failed.
								SpringProxAPI.SPROX.Tcl_Deselect(0xff);
							}
							else {
								SpringProxAPI.SPROX.B_Halt(INFO);
							}
						}
						else {
							SpringProxAPI.SPROX.B_Halt(INFO);
						}
					}

					// Error (card NONE is fine), show
					if ((rc != 0) && (rc != -1))
						this.Dialog(null, rc);

					// Polling card A
					len = (byte)UID.Length;
					rc = SpringProxAPI.SPROX.A_SelectIdle(ATQA, UID, ref len, SAK);
					if (rc == 0) {
						this.Dialog("Type A card :", 0);
						// ATQA is printed in reverse byte order, so {0x04, 0x00} shows as "0004".
						this.Dialog(this.ToHex(UID, len) + " " + this.ToHex(ATQA, 2, true) +  " " + this.ToHex(SAK, 1), 0);

						// If T=CL is here and wished we need to request ATS to see if CPU
						if (this.cbTCL.Checked && ((SAK[0] & 0x20) != 0)) {
							// len is reused here as the ATS capacity of 32 and is overwritten with
							// the ATS length.
							len = (byte)ATS.Length;
							rc = SpringProxAPI.SPROX.TclA_GetAts(0xFF, ATS, ref len);
							if (rc == 0) {
								this.Dialog("T=CL ATS :", 0);
								this.Dialog(this.ToHex(ATS, len), 0);
							}

							SpringProxAPI.SPROX.Tcl_Deselect(0xff);
						}
						else {
							SpringProxAPI.SPROX.A_Halt();
						}
					}

					// Error (card NONE is fine), show
					if ((rc != 0) && (rc != -1))
						this.Dialog(null, rc);
				}

				this.tmrWork.Enabled = true;
			}
		}
    }
}
