namespace FenbeRex.Gps
{
    partial class TrialForm
    {
        private System.Windows.Forms.Button SupportButton;
        private System.Windows.Forms.Button ContinueTrialButton;
        private System.Windows.Forms.Button BuyButton;
        private System.Windows.Forms.LinkLabel LicenseHelp;
        private System.Windows.Forms.Button StopButton;
        private System.Windows.Forms.ProgressBar TrialProgress;
        private System.Windows.Forms.Label TrialLabel;
        private System.Windows.Forms.Timer ProgressBlinkTimer;
        private Controls.FadePanel FadePanel;
        private System.Windows.Forms.Label label1;
        private System.ComponentModel.IContainer components;
    }
}
