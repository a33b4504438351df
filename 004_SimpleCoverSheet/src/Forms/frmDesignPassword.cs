/*
 * Modal password dialog built in code, with its layout chosen once in the constructor. Verify mode
 * is used when the sheet has a password and isn't logged in. Otherwise set mode shows a second box
 * for confirmation. The OK button does not close the dialog by itself: its click handler checks
 * the input, writes LoggedIn or Password on the sheet, and only then sets DialogResult.OK. Cancel
 * leaves the sheet untouched.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using SimpleCoverSheet.Localization;
using SimpleCoverSheetShared;

namespace SimpleCoverSheet.Forms
{
    /// <summary>
    /// The design password of a sheet. When the sheet has a password and isn't logged in, the
    /// password must be entered to go on (OK logs the sheet in). Otherwise a new password is
    /// entered twice; an empty one removes the password. Setting one doesn't log the sheet in,
    /// so switching back to Design mode asks for it.
    /// </summary>
    public class frmDesignPassword : Form
    {
        private readonly CCoversheet m_csCoversheet;
        private readonly bool m_bVerify;
        private readonly TextBox txtPassword = new TextBox();
        private readonly TextBox txtConfirm = new TextBox();

        public frmDesignPassword(CCoversheet coversheet)
        {
            if (coversheet == null)
                throw new ArgumentNullException("coversheet");
            m_csCoversheet = coversheet;
            // The mode is read once. A change to the sheet while the dialog is open doesn't switch
            // it.
            m_bVerify = !String.IsNullOrEmpty(coversheet.Password) && !coversheet.LoggedIn;

            Text = COEMLocalizer.ApplicationCaption;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = MaximizeBox = ShowInTaskbar = false;
            // Each row takes 50 pixels, so the form is 110 high for one row and 160 for two.
            ClientSize = new Size(320, m_bVerify ? 110 : 160);

            int top = 12;
            AddRow(m_bVerify ? "Enter the design password:" : "New design password:", txtPassword, ref top);
            if (!m_bVerify)
                AddRow(Localizer.PleaseConfirmPassword, txtConfirm, ref top);

            // DialogResult None keeps the dialog open when OK or Enter is pressed, so a failed
            // check can return without closing.
            Button btnOK = new Button { Text = "OK", DialogResult = DialogResult.None, Location = new Point(152, top + 4), Size = new Size(75, 25) };
            Button btnCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(233, top + 4), Size = new Size(75, 25) };
            btnOK.Click += btnOK_Click;
            Controls.Add(btnOK);
            Controls.Add(btnCancel);
            AcceptButton = btnOK;
            CancelButton = btnCancel;
        }

        private void AddRow(string caption, TextBox box, ref int top)
        {
            Controls.Add(new Label { Text = caption, Location = new Point(12, top), Size = new Size(296, 18) });
            box.UseSystemPasswordChar = true;
            box.Location = new Point(12, top + 20);
            box.Size = new Size(296, 20);
            Controls.Add(box);
            // After the first row, top is 62, so in verify mode the buttons sit at 66.
            top += 50;
        }

        private void btnOK_Click(object sender, EventArgs e)
        {
            if (m_bVerify)
            {
                // A plain string comparison, so case and spaces matter.
                if (txtPassword.Text != m_csCoversheet.Password)
                {
                    MessageBox.Show(this, "The password is wrong.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    // Selecting the text lets the user retype over the wrong entry at once.
                    txtPassword.SelectAll();
                    return;
                }
                m_csCoversheet.LoggedIn = true;
            }
            else
            {
                // On a mismatch the dialog stays open and focus goes to the confirmation box. Two
                // empty boxes count as equal.
                if (txtPassword.Text != txtConfirm.Text)
                {
                    MessageBox.Show(this, Localizer.PleaseConfirmPassword, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    txtConfirm.Focus();
                    return;
                }
                // Only the password changes here, and LoggedIn is not touched.
                m_csCoversheet.Password = txtPassword.Text;
            }
            DialogResult = DialogResult.OK;
        }
    }
}
