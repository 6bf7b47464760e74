/*
 * Hidden host form for two ActiveX controls. It is reached through a shared instance that is
 * created again whenever it is needed.
 */
using System;
using System.Windows.Forms;

namespace Zalvonor
{
    // 暗号化コントロールとダイジェスト コントロールを載せるフォーム (表示はしない)。
    // NDLC040 は DefInstance の axCrypt1 と axDigest1 を使う。
    public class NDLG040 : System.Windows.Forms.Form
    {
        private static NDLG040 m_vb6FormDefInstance;

        public static NDLG040 DefInstance
        {
            get
            {
                // A disposed form is replaced, so callers never get a form whose controls have
                // already been torn down.
                if (m_vb6FormDefInstance == null || m_vb6FormDefInstance.IsDisposed)
                {
                    m_vb6FormDefInstance = new NDLG040();
                }
                return m_vb6FormDefInstance;
            }
            set
            {
                // The setter lets callers drop or swap the shared form; if it is set to null, the
                // next get creates a new one.
                m_vb6FormDefInstance = value;
            }
        }

        public AxneoCRYPTLib.AxCrypt axCrypt1;
        public AxneoDIGESTLib.AxDigest axDigest1;

        public NDLG040()
        {
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            this.axCrypt1 = new AxneoCRYPTLib.AxCrypt();
            this.axDigest1 = new AxneoDIGESTLib.AxDigest();
            this.SuspendLayout();
            //
            // axCrypt1
            //
            this.axCrypt1.Location = new System.Drawing.Point(8, 8);
            this.axCrypt1.Name = "axCrypt1";
            this.axCrypt1.Size = new System.Drawing.Size(32, 32);
            this.axCrypt1.TabIndex = 0;
            //
            // axDigest1
            //
            this.axDigest1.Location = new System.Drawing.Point(48, 8);
            this.axDigest1.Name = "axDigest1";
            this.axDigest1.Size = new System.Drawing.Size(32, 32);
            this.axDigest1.TabIndex = 1;
            //
            // NDLG040
            //
            this.ClientSize = new System.Drawing.Size(88, 48);
            this.Controls.Add(this.axDigest1);
            this.Controls.Add(this.axCrypt1);
            this.Name = "NDLG040";
            this.Text = "NDLG040";
            this.ResumeLayout(false);
        }
    }
}
