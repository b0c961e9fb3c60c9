/*
 * Shows the trial notice dialog. The constructor reads four web links from the registry, falling
 * back to built-in defaults, then sets the status text and fills the progress bar from
 * Receiver.TrialDaysElapsed at 24 units per day. On each activation until a download has begun, a
 * low-priority background thread fetches a remote picture and hands it back to the UI thread,
 * which cross-fades it into the banner panel. A 500 ms timer makes the bar blink between two
 * values, and closing the form aborts the download thread. The buttons, link and banner open their
 * web pages with Process.Start.
 */
using System;
using System.Windows.Forms;
using System.Diagnostics;
using System.Net;
using Microsoft.Win32;
using System.Drawing;
using System.Threading;
using System.IO;
using System.ComponentModel;

namespace FenbeRex.Gps
{
    internal partial class TrialForm : Form
    {
        #region Class members
        /// <summary>
        /// Flips on every timer tick; true shows the full elapsed value and false shows half a day
        /// less.
        /// </summary>
        private bool ProgressBlink;
        /// <summary>
        /// Set only by GetTrialImage, so it stays null if no activation ever started a download;
        /// TrialForm_Closing checks for that before aborting.
        /// </summary>
        private Thread DownloadThread;
        private Bitmap TrialBitmap;
        private string ImageURL;
        private string PurchaseURL;
        private string HomeURL;
        private string SupportURL;
        /// <summary>
        /// Set at the start of the download attempt, before any network call, so later Activated
        /// events start no second thread even when the download fails.
        /// </summary>
        private bool IsAlreadyDownloaded = false;
        #endregion
        #region Constructor
        /// <summary>
        /// Creates a new TrialForm instance.
        /// </summary>
        public TrialForm()
        {
            InitializeComponent();
            RegistryKey key = null;
            try
            {
                try
                {
                    // OpenSubKey returns null when the key is absent, so the next GetValue throws
                    // and the catch below applies all four defaults, not only the missing ones.
                    key = Registry.LocalMachine.OpenSubKey(@"Software\FenbeRex Software\GPS.NET\Trial Links");
                    ImageURL = key.GetValue("Trial Image URL", "http://www.vendor.example/TrialTick.aspx?Version=1.5.5000.4").ToString();
                    PurchaseURL = key.GetValue("Purchase URL", "http://www.vendor.example/Pricing.aspx").ToString();
                    HomeURL = key.GetValue("Home URL", "http://www.vendor.example").ToString();
                    SupportURL = key.GetValue("Support URL", "http://www.vendor.example/Support.aspx?Platform=NET11").ToString();
                }
                catch
                {
                    ImageURL = "http://www.vendor.example/TrialTick.aspx?Version=1.5.5000.4";
                    PurchaseURL = "http://www.vendor.example/Pricing.aspx";
                    HomeURL = "http://www.vendor.example";
                    SupportURL = "http://www.vendor.example/Support.aspx?Platform=NET11";
                }
            }
            finally
            {
                // Runs whether or not the reads succeeded; key is still null if opening failed.
                if (key != null)
                {
                    key.Close();
                }
            }
            this.TrialProgress.Value = 0;
            // 720 is 30 days of 24 units, so each elapsed day advances the bar by 24; day 10 gives
            // 240.
            this.TrialProgress.Maximum = 720;
            // After day 30 this button no longer works, so the dialog cannot return
            // DialogResult.Yes through it; Cancel and the web links stay usable.
            if (Receiver.TrialDaysElapsed > 30)
            {
                this.ContinueTrialButton.Enabled = false;
            }
            // Day 30 has its own case, which is matched before default; days 1 to 29 show the
            // remaining count, and anything above 30 shows the expired text.
            switch (Receiver.TrialDaysElapsed)
            {
                case 0:
                    this.TrialLabel.Text = "Thank you for trying GPS.NET!  Your free one-month trial starts today.";
                    break;
                case 30:
                    this.TrialLabel.Text = "Expires tonight!  Purchase now to avoid interruptions.";
                    break;
                default:
                    if (Receiver.TrialDaysElapsed > 30)
                    {
                        this.TrialLabel.Text = "Your free trial has now expired.";
                    }
                    else
                    {
                        this.TrialLabel.Text = "Your free trial expires in " + Receiver.TrialDaysRemaining + " days.";
                    }
                    break;
            }
            // Clamps to a full bar, because elapsed days times 24 would exceed Maximum after day
            // 30 and ProgressBar rejects values above it.
            if (Receiver.TrialDaysElapsed > 30)
            {
                this.TrialProgress.Value = this.TrialProgress.Maximum;
            }
            else
            {
                this.TrialProgress.Value = (Receiver.TrialDaysElapsed * 24);
            }
        }
        #endregion
        #region Cleanup
        /// <summary>
        /// Cleanup after the form closes.
        /// </summary>
        /// <param name="disposing">True if disposing resources, false otherwise.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #endregion
        #region InitializeComponent()
        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.Resources.ResourceManager resources = new System.Resources.ResourceManager(typeof(TrialForm));
            this.SupportButton = new System.Windows.Forms.Button();
            this.ContinueTrialButton = new System.Windows.Forms.Button();
            this.StopButton = new System.Windows.Forms.Button();
            this.TrialProgress = new System.Windows.Forms.ProgressBar();
            this.BuyButton = new System.Windows.Forms.Button();
            this.LicenseHelp = new System.Windows.Forms.LinkLabel();
            this.TrialLabel = new System.Windows.Forms.Label();
            this.ProgressBlinkTimer = new System.Windows.Forms.Timer(this.components);
            this.FadePanel = new FenbeRex.Gps.Controls.FadePanel();
            this.label1 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // SupportButton
            // 
            this.SupportButton.BackColor = System.Drawing.Color.Gainsboro;
            this.SupportButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.SupportButton.Font = new System.Drawing.Font("Trebuchet MS", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.SupportButton.ForeColor = System.Drawing.Color.Black;
            this.SupportButton.Location = new System.Drawing.Point(363, 318);
            this.SupportButton.Name = "SupportButton";
            this.SupportButton.Size = new System.Drawing.Size(87, 24);
            this.SupportButton.TabIndex = 0;
            this.SupportButton.Text = "Get Support";
            this.SupportButton.Click += new System.EventHandler(this.SupportButton_Click);
            // 
            // ContinueTrialButton
            // 
            this.ContinueTrialButton.BackColor = System.Drawing.Color.Gainsboro;
            this.ContinueTrialButton.DialogResult = System.Windows.Forms.DialogResult.Yes;
            this.ContinueTrialButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.ContinueTrialButton.Font = new System.Drawing.Font("Trebuchet MS", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.ContinueTrialButton.ForeColor = System.Drawing.Color.Black;
            this.ContinueTrialButton.Location = new System.Drawing.Point(456, 288);
            this.ContinueTrialButton.Name = "ContinueTrialButton";
            this.ContinueTrialButton.Size = new System.Drawing.Size(87, 24);
            this.ContinueTrialButton.TabIndex = 1;
            this.ContinueTrialButton.Text = "Continue Trial";
            // 
            // StopButton
            // 
            this.StopButton.BackColor = System.Drawing.Color.Gainsboro;
            this.StopButton.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.StopButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.StopButton.Font = new System.Drawing.Font("Trebuchet MS", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.StopButton.ForeColor = System.Drawing.Color.Black;
            this.StopButton.Location = new System.Drawing.Point(456, 318);
            this.StopButton.Name = "StopButton";
            this.StopButton.Size = new System.Drawing.Size(87, 24);
            this.StopButton.TabIndex = 2;
            this.StopButton.Text = "Cancel";
            // 
            // TrialProgress
            // 
            this.TrialProgress.Location = new System.Drawing.Point(6, 324);
            this.TrialProgress.Maximum = 720;
            this.TrialProgress.Name = "TrialProgress";
            this.TrialProgress.Size = new System.Drawing.Size(258, 18);
            this.TrialProgress.TabIndex = 4;
            // 
            // BuyButton
            // 
            this.BuyButton.BackColor = System.Drawing.Color.Gainsboro;
            this.BuyButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.BuyButton.Font = new System.Drawing.Font("Trebuchet MS", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.BuyButton.ForeColor = System.Drawing.Color.Black;
            this.BuyButton.Location = new System.Drawing.Point(363, 288);
            this.BuyButton.Name = "BuyButton";
            this.BuyButton.Size = new System.Drawing.Size(87, 24);
            this.BuyButton.TabIndex = 5;
            this.BuyButton.Text = "Unlock";
            this.BuyButton.Click += new System.EventHandler(this.BuyButton_Click);
            // 
            // LicenseHelp
            // 
            this.LicenseHelp.Font = new System.Drawing.Font("Trebuchet MS", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.LicenseHelp.ForeColor = System.Drawing.Color.Black;
            this.LicenseHelp.LinkColor = System.Drawing.Color.Black;
            this.LicenseHelp.Location = new System.Drawing.Point(270, 288);
            this.LicenseHelp.Name = "LicenseHelp";
            this.LicenseHelp.Size = new System.Drawing.Size(87, 57);
            this.LicenseHelp.TabIndex = 6;
            this.LicenseHelp.TabStop = true;
            this.LicenseHelp.Text = "I am an existing customer.  How do I get rid of this window?";
            this.LicenseHelp.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            this.LicenseHelp.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.LicenseHelp_LinkClicked);
            // 
            // TrialLabel
            // 
            this.TrialLabel.Font = new System.Drawing.Font("Trebuchet MS", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.TrialLabel.ForeColor = System.Drawing.Color.Black;
            this.TrialLabel.Location = new System.Drawing.Point(6, 288);
            this.TrialLabel.Name = "TrialLabel";
            this.TrialLabel.Size = new System.Drawing.Size(258, 33);
            this.TrialLabel.TabIndex = 9;
            this.TrialLabel.Text = "...";
            // 
            // ProgressBlinkTimer
            // 
            this.ProgressBlinkTimer.Enabled = true;
            this.ProgressBlinkTimer.Interval = 500;
            this.ProgressBlinkTimer.Tick += new System.EventHandler(this.ProgressBlinkTimer_Tick);
            // 
            // FadePanel
            // 
            this.FadePanel.Cursor = System.Windows.Forms.Cursors.Hand;
            this.FadePanel.FadeTime = 1.0;
            this.FadePanel.ImageA = ((System.Drawing.Image)(resources.GetObject("FadePanel.ImageA")));
            this.FadePanel.ImageB = null;
            this.FadePanel.Location = new System.Drawing.Point(0, 0);
            this.FadePanel.Name = "FadePanel";
            this.FadePanel.Size = new System.Drawing.Size(555, 280);
            this.FadePanel.TabIndex = 10;
            this.FadePanel.Text = "fadePanel1";
            this.FadePanel.Click += new System.EventHandler(this.FadePanel_Click);
            // 
            // label1
            // 
            this.label1.BackColor = System.Drawing.Color.Black;
            this.label1.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(128)))), ((int)(((byte)(0)))));
            this.label1.Location = new System.Drawing.Point(453, 248);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(100, 15);
            this.label1.TabIndex = 11;
            this.label1.Text = "Version 1.5.5000.4";
            // 
            // TrialForm
            // 
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(549, 349);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.TrialProgress);
            this.Controls.Add(this.TrialLabel);
            this.Controls.Add(this.LicenseHelp);
            this.Controls.Add(this.BuyButton);
            this.Controls.Add(this.StopButton);
            this.Controls.Add(this.ContinueTrialButton);
            this.Controls.Add(this.SupportButton);
            this.Controls.Add(this.FadePanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "TrialForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "GPS.NET Free 30-Day Trial";
            this.Closing += new System.ComponentModel.CancelEventHandler(this.TrialForm_Closing);
            this.Activated += new System.EventHandler(this.TrialForm_Activated);
            this.ResumeLayout(false);

        }
        #endregion
        #region GetTrialImage()
        /// <summary>
        /// Runs on the UI thread through Invoke from DownloadImage, after TrialBitmap has been set.
        /// </summary>
        private void UpdateTrialImage(object sender, EventArgs e)
        {
            this.FadePanel.ImageB = TrialBitmap;
            this.FadePanel.Fade();
        }
        /// <summary>
        /// Starts the download for the trial tick image.
        /// </summary>
        private void DownloadImage()
        {
            using (WebClient client = new WebClient())
            {
                // Any failure, including the abort from TrialForm_Closing, is swallowed and leaves
                // the banner on its designer image.
                try
                {
                    IsAlreadyDownloaded = true;
                    Stream stream = client.OpenRead(ImageURL);
                    TrialBitmap = new Bitmap(stream);
                    stream.Close();
                    // The bitmap was built on the worker thread; Invoke hands the panel update to
                    // the thread that owns the form.
                    Invoke(new EventHandler(UpdateTrialImage));
                }
                catch (ThreadAbortException) { }
                catch (Exception) { }
            }
        }
        private void GetTrialImage(object sender, EventArgs e)
        {
            // Background status means the thread does not keep the process alive, and lowest
            // priority keeps it from competing with the UI.
            DownloadThread = new Thread(new ThreadStart(DownloadImage));
            DownloadThread.IsBackground = true;
            DownloadThread.Priority = ThreadPriority.Lowest;
            DownloadThread.Name = "GPS.NET News image download thread (http://www.vendor.example)";
            DownloadThread.Start();
            Thread.Sleep(1);
        }
        #endregion
        #region Event handlers
        private void SupportButton_Click(object sender, EventArgs e)
        {
            Process.Start(SupportURL);
        }
        private void BuyButton_Click(object sender, EventArgs e)
        {
            Process.Start(PurchaseURL);
        }
        private void LicenseHelp_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
        {
            Process.Start(@"http://www.vendor.example/kb/article.aspx?id=10172");
        }
        private void TrialForm_Closing(object sener, CancelEventArgs e)
        {
            // This is null when the form closes before any activation started a download.
            if (this.DownloadThread != null)
            {
                this.DownloadThread.Abort();
            }
        }
        private void TrialForm_Activated(object sender, EventArgs e)
        {
            try
            {
                if (this.IsAlreadyDownloaded)
                {
                    return;
                }
                else
                {
                    // Activated already runs on the UI thread, so this Invoke calls GetTrialImage
                    // synchronously; any exception is rethrown to the caller.
                    Invoke(new EventHandler(GetTrialImage));
                }
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        private void FadePanel_Click(object sender, EventArgs e)
        {
            Process.Start(HomeURL);
        }
        private void ProgressBlinkTimer_Tick(object sender, EventArgs e)
        {
            try
            {
                // After the trial ends, the bar stays full and the timer is switched off for good.
                if (Receiver.TrialDaysElapsed > 30)
                {
                    this.TrialProgress.Value = this.TrialProgress.Maximum;
                    ProgressBlinkTimer.Enabled = false;
                }
                else
                {
                    this.ProgressBlink = !this.ProgressBlink;
                    if (this.ProgressBlink)
                    {
                        this.TrialProgress.Value = Receiver.TrialDaysElapsed * 24;
                    }
                    else
                    {
                        // The off phase shows half a day (12 units) less, so day 10 alternates
                        // between 240 and 228. Day 0 would give -12, which is clamped to 0 because
                        // ProgressBar rejects negative values.
                        int o = ((Receiver.TrialDaysElapsed * 24) - 12);
                        if (o < 0)
                        {
                            o = 0;
                        }
                        this.TrialProgress.Value = o;
                    }
                    // Forces an immediate repaint so the change shows on this tick.
                    this.Refresh();
                }
            }
            catch (Exception) { }
        }
        #endregion
    }
}
