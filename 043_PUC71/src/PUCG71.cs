/*
 * Progress dialog for the PUC71 check. It stays on top, centred on the screen, has no control box,
 * and shows a progress bar that is reset to zero on each load. Its Cancel button only raises the
 * public canceled flag.
 */
using System;
using System.Windows.Forms;

namespace PUC71 {
	/// <summary>
	/// 受付チェック(PUC71)の進捗状況画面。PUCG73 と同じ作り。キャンセルボタンは中止フラグを立てるだけ。
	/// </summary>
	public class PUCG71 : System.Windows.Forms.Form {
		#region プロパティ
		/// <summary>
		/// 中止フラグ
		/// </summary>
		public volatile bool canceled = false;
		#endregion

		private System.ComponentModel.IContainer components;
		public System.Windows.Forms.Button cmdCancel;
		public System.Windows.Forms.ProgressBar prgMessage3;
		private System.Windows.Forms.Label lblMessage1;
		#region event処理
		/// <summary>
		/// This only records the request. The volatile field means a thread reading the flag sees
		/// the write.
		/// </summary>
		public void cmdCancel_Click(System.Object sender, System.EventArgs e) {
			canceled = true;
		}
		#endregion
		public PUCG71() {

			//
			// Windows フォーム デザイナ サポートに必要です。
			//
			InitializeComponent();
		}

		protected override void Dispose(bool disposing) {
			if (disposing && components != null) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region [Windows Form デザイナで生成されたコード] 
		private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PUCG71));
			this.cmdCancel = new System.Windows.Forms.Button();
			this.prgMessage3 = new System.Windows.Forms.ProgressBar();
			this.lblMessage1 = new System.Windows.Forms.Label();
			this.lblMessage2 = new System.Windows.Forms.Label();
			this.SuspendLayout();
			//
			//cmdCancel
			//
			this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.cmdCancel.Location = new System.Drawing.Point(128, 86);
			this.cmdCancel.Name = "cmdCancel";
			this.cmdCancel.Size = new System.Drawing.Size(75, 23);
			this.cmdCancel.TabIndex = 1;
			this.cmdCancel.Text = "キャンセル";
			this.cmdCancel.UseVisualStyleBackColor = true;
			this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
			//
			//prgMessage3
			//
			this.prgMessage3.Location = new System.Drawing.Point(14, 57);
			this.prgMessage3.Name = "prgMessage3";
			this.prgMessage3.Size = new System.Drawing.Size(299, 23);
			this.prgMessage3.TabIndex = 3;
			//
			//lblMessage1
			//
			this.lblMessage1.AutoSize = true;
			this.lblMessage1.Location = new System.Drawing.Point(14, 13);
			this.lblMessage1.Name = "lblMessage1";
			this.lblMessage1.Size = new System.Drawing.Size(172, 12);
			this.lblMessage1.TabIndex = 5;
			this.lblMessage1.Text = "受付チェック処理を実行しています。";
			//
			// lblMessage2
			//
			this.lblMessage2.AutoSize = true;
			this.lblMessage2.Location = new System.Drawing.Point(13, 29);
			this.lblMessage2.Name = "lblMessage2";
			this.lblMessage2.Size = new System.Drawing.Size(279, 12);
			this.lblMessage2.TabIndex = 6;
            this.lblMessage2.Text = "処理を中断する場合、キャンセルボタンを押下してください。";
            //
            //PUCG71
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.ClientSize = new System.Drawing.Size(325, 114);
			this.ControlBox = false;
			this.Controls.Add(this.lblMessage2);
			this.Controls.Add(this.lblMessage1);
			this.Controls.Add(this.prgMessage3);
			this.Controls.Add(this.cmdCancel);
			this.Icon = (System.Drawing.Icon)resources.GetObject("$this.Icon");
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "PUCG71";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "受付チェック";
            this.Load += new System.EventHandler(this.PUCG71_Load);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
        private System.Windows.Forms.Label lblMessage2;

        /// <summary>
        /// 画面表示時：最前面に出し、画面中央に置く
        /// </summary>
        private void PUCG71_Load(object sender, EventArgs e) {
            TopMost = true;
            // The bar is reset on every load, so a form that is shown again starts from zero.
            prgMessage3.Value = 0;
            // The form is brought forward so that it is above other windows as well as topmost.
            this.Activate();
            // Centring on the screen replaces the CenterParent start position set in the designer.
            this.CenterToScreen();
        }
    }
}
