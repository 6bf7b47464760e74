/*
 * Writes a check-result report file in a capsule format, and defines a small progress dialog with
 * a cancel flag. MakeReportFileXCP reads two XML templates from the startup folder and wraps them
 * in a CapsuleXML block. It then writes Shift_JIS lines of quoted, comma-separated records: page
 * headers H1/H2, detail rows D1, and a trailer T2 with overflow notices and error codes. When item
 * errors exist and is6Err is false, a second PRR02 section copies pre-formatted lines from a
 * temporary file and ends with T1; the file always ends with "E". PUCG73 sets a volatile flag when
 * its cancel button is clicked.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using PUC73;
using static PUC73.PUC73Com;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;

namespace PUC73 {
	/// <summary>
	/// Builds the report from header, control, list and file-count data passed in by the caller.
	/// </summary>
	public class PUC73MakeReport {
		CultureInfo culture = new CultureInfo("ja-JP", true);

		#region コンストラクタ
		public PUC73MakeReport() : base() {
		}
		#endregion

		#region エラーレポートXCPファイル作成処理

		/// <summary>
		/// エラーレポートXCPファイル作成処理
		/// </summary>
		/// <param name="vRptFolder"></param>
		/// <param name="rCtlData"></param>
		/// <param name="rHdData"></param>
		/// <param name="rLstData"></param>
		/// <param name="ShoriYM"></param>
		/// <param name="hsMediaData"></param>
		/// <param name="tempFile"></param>
		/// <param name="fileData"></param>
		/// <returns>0=正常、1=異常</returns>
		public int MakeReportFileXCP(string vRptFolder, getControlData rCtlData, getHeaderData rHdData, ArrayList rLstData, System.DateTime ShoriYM, Hashtable hsMediaData, string tempFile, fileDbData fileData) {
			int RepStatus;
			int pageCnt = 0;
			string mediaNa = "";
			string chkXmlPath = "";
			string pr01Buf = "";
			string pr02Buf = "";
			string hedBuf = "";
			string frPage = "";
			string medBuf = "";
			string createYmd = "";
			string kitei = "";
			StreamWriter fr = null;
			StreamReader fR01 = null;
			StreamReader fR02 = null;
			StreamReader steprd = null;
			bool isTB002 = false;

			try {
				// 媒体名称取得処理
				if (rHdData.ErrCode != ("601") && rHdData.ErrCode != ("308")) {
					// Codes 601 and 308 skip the lookup, so mediaNa stays empty; a code missing
					// from the Hashtable makes the indexer return null.
					mediaNa = (string)(hsMediaData[rHdData.MediaCD]);
				}

				//和暦属性を登録
				culture.DateTimeFormat.Calendar = new JapaneseCalendar();
				// The calendar is set to JapaneseCalendar just above, so "gg" gives the era name
				// and "yy" the era year. This text is reused in the T2 and T1 records.
				rHdData.ReceiveDate = ShoriYM.ToString("ggyy年M月d日", culture);
				// Taken from the normal and error counts, which are not changed later; it fills
				// the PRR02 header.
				var allRecordCount = rHdData.NormalRecordCount + rHdData.ErrRecordCount;

				// EXtensible Capsuleテンプレート読み込み処理
				chkXmlPath = Application.StartupPath + XML_FILE_PATH;
				// Each template is read whole with the system default encoding and written back
				// unchanged inside the CapsuleXML block.
				using (fR01 = new StreamReader(chkXmlPath + FILE_XML_PRR01, System.Text.Encoding.Default)) {
					pr01Buf = fR01.ReadToEnd();
				}
				using (fR02 = new StreamReader(chkXmlPath + FILE_XML_PRR02, System.Text.Encoding.Default)) {
					pr02Buf = fR02.ReadToEnd();
				}

				// 出力ファイルオープン
				using (fr = new StreamWriter(vRptFolder, false, System.Text.Encoding.GetEncoding("Shift_JIS"))) {

					// ヘッダレコード作成
					fr.WriteLine("<CapsuleXML>");
					fr.WriteLine(pr01Buf);
					// isTB002 records that the PRR02 template was written, so the second section
					// is only produced when its template is present.
					if (rHdData.ErrItemCount > 0) {
						isTB002 = true;
						fr.WriteLine(pr02Buf);
					}
					fr.WriteLine("</CapsuleXML>");
					fr.WriteLine("XML_ID=\"PRR01\" XML_File=\"PRR01.xml\"");

					// ページ数取得処理
					if (rLstData.Count > 0) {
						// Ceiling division: with a page size of 10, 25 rows give 2 full pages plus
						// a remainder of 5, so 3 pages. An empty list still reports 1 page.
						if (rLstData.Count % PAGE_MAX_LIST > 0) {
							pageCnt = (rLstData.Count / PAGE_MAX_LIST) + 1;
						} else {
							pageCnt = (rLstData.Count / PAGE_MAX_LIST);
						}
					} else {
						pageCnt = 1;
					}
					// The H1 line holds the total page count and is written again at every page
					// break.
					frPage = "\"" + "H1" + "\"" + "," +
								"\"" + "支援給付金" + "\"" + "," +
								"\"" + "情報受付チェック処理　処理結果リスト" + "\"" + "," +
								"\"" + pageCnt.ToString() + "　頁" + "\"";
					fr.WriteLine(frPage);

					// 媒体情報編集
					if (rHdData.MediaCD != "" || mediaNa != "") {
						medBuf = rHdData.MediaCD + "　" + mediaNa;
					}

					// 日付編集
					if (rCtlData.CreateDate != "") {
						// CreateDate needs at least eight characters; it is split 4-2-2 and joined
						// with dots.
						createYmd = string.Format("{0}.{1}.{2}",
							rCtlData.CreateDate.Substring(0, 4),
							rCtlData.CreateDate.Substring(4, 2),
							rCtlData.CreateDate.Substring(6, 2));
					}

					// ヘッダ２
					rCtlData.FileRecordCount = rCtlData.FileRecordCount + 2; //ヘッダレコード＋トレーラーレコード
					rHdData.RecordCount = rHdData.RecordCount + 2; //ヘッダレコード＋トレーラーレコード

					// The normal count includes fileData.warCount. The error count adds four
					// file-level counters to ErrRecordCount.
					hedBuf = "\"" + "H2" + "\"" + "," +
								"\"" + rCtlData.MunicipalityCD + "\"" + "," +
								"\"" + medBuf + "\"" + "," +
								"\"" + rCtlData.MediaNo + "\"" + "," +
								"\"" + createYmd + "\"" + "," +
								"\"" + rCtlData.FileRecordCount.ToString() + "\"" + "," +
								"\"" + rHdData.RecordCount.ToString() + "\"" + "," +
								"\"" + (rHdData.NormalRecordCount + fileData.warCount).ToString() + "\"" + "," +
								"\"" + (rHdData.ErrRecordCount + fileData.fCount + fileData.kCount + fileData.iraiCount + fileData.kingakuCount).ToString() + "\"";
					fr.WriteLine(hedBuf);

					// 対象データ情報集計情報処理（明細部）
					for (int i = 0; i < rLstData.Count; i++) {
						// Before rows PAGE_MAX_LIST, 2×PAGE_MAX_LIST and so on, H1 and H2 are
						// repeated. The first page's headers were already written above.
						if (i > 0 && i % PAGE_MAX_LIST == 0) {
							fr.WriteLine(frPage);
							fr.WriteLine(hedBuf);
						}
						fr.WriteLine(
							"\"" + "D1" + "\"" + "," +
							"\"" + ((getListData)(rLstData[i])).TsuchiNaiyou + "\"" + "," +
							"\"" + ((getListData)(rLstData[i])).CheckCount.ToString() + "\"" + "," +
							"\"" + ((getListData)(rLstData[i])).RecordCount.ToString() + "\"" + "," +
							"\"" + ((getListData)(rLstData[i])).NormalRecordCount.ToString() + "\"" + "," +
							"\"" + ((getListData)(rLstData[i])).ErrRecordCount.ToString() + "\"" + "");
					}

					// トレーラの文章編集
					string wrBuf = "";
					string wrBuf2 = "";
					string wrBuf3 = "";
					string wrBuf4 = "";
					string wrBuf5 = "";
					string wrBuf6 = "";
					if (fileData.err100 != "") {
						wrBuf = "次のエラーは１００件以上発生しているため、１００件以降はエラーリストには表示されておりません。";
						// The last character of err100 is dropped before "エラー理由" is prefixed.
						wrBuf2 = "エラー理由" + fileData.err100.Substring(0, fileData.err100.Length - 1);
					}
					if (rHdData.isZenken) {
						wrBuf3 = "全体エラーが" + rHdData.iAll + "件以上発生しているため、" + rHdData.iAll + "件以降のエラー詳細は表示されておりません。";
					}

					// エラー詳細行編集
					string errCode = "";
					string errBuf = "";
					string errCode2 = "";
					string errBuf2 = "";
					string errCode3 = "";
					string errBuf3 = "";
					if (rHdData.ErrCode != "") {
						errCode = rHdData.ErrCode;
						errBuf = rHdData.ErrMsg;
					}
					if (rHdData.ErrCodeTsu != "") {
						errCode2 = rHdData.ErrCodeTsu;
						errBuf2 = rHdData.ErrMsgTsu;
					}
					if (rHdData.ErrCodeTsu2 != "") {
						errCode3 = rHdData.ErrCodeTsu2;
						errBuf3 = rHdData.ErrMsgTsu2;
					}

					// T2 is always written with fourteen fields, even when every message and code
					// is empty.
					fr.WriteLine("\"" + "T2" + "\"" + "," +
						"\"" + wrBuf + "\"" + "," +
						"\"" + wrBuf2 + "\"" + "," +
						"\"" + wrBuf3 + "\"" + "," +
						"\"" + wrBuf4 + "\"" + "," +
						"\"" + wrBuf5 + "\"" + "," +
						"\"" + wrBuf6 + "\"" + "," +
						"\"" + errCode + "\"" + "," +
						"\"" + errBuf + "\"" + "," +
						"\"" + errCode2 + "\"" + "," +
						"\"" + errBuf2 + "\"" + "," +
						"\"" + errCode3 + "\"" + "," +
						"\"" + errBuf3 + "\"" + "," +
						"\"" + rHdData.ReceiveDate + "\"" + "");   //処理日

					// 項目エラーList取得
					if (isTB002 && rHdData.ErrItemCount > 0 && !rHdData.is6Err) {

						if (rHdData.ErrItemCount > 0) {
							// Same ceiling rule as the list pages, using PAGE_MAX_ERROR on
							// ErrItemCount.
							if (rHdData.ErrItemCount % PAGE_MAX_ERROR > 0) {
								pageCnt = (rHdData.ErrItemCount / PAGE_MAX_ERROR) + 1;

							} else {
								pageCnt = (rHdData.ErrItemCount / PAGE_MAX_ERROR);
							}
						} else {
							pageCnt = 1;
						}
						fr.WriteLine("XML_ID=\"PRR02\" XML_File=\"PRR02.xml\"");
						frPage = "\"" + "H1" + "\"" + "," +
								"\"" + "支援給付金" + "\"" + "," +
								"\"" + "情報受付チェック処理　項目チェックエラー情報" + "\"" + "," +
								"\"" + pageCnt.ToString() + "　頁" + "\"";
						fr.WriteLine(frPage);

						// 媒体情報編集
						if (rHdData.MediaCD != "" || mediaNa != "") {
							medBuf = rHdData.MediaCD + "　" + mediaNa;
						}
						// This H2 has a different field order from the first one: FileRecordCount
						// comes before MediaNo, followed by allRecordCount, createYmd and
						// ErrItemCount.
						hedBuf = "\"" + "H2" + "\"" + "," +
							"\"" + rCtlData.MunicipalityCD + "\"" + "," +
							"\"" + medBuf + "\"" + "," +
							"\"" + rCtlData.FileRecordCount.ToString() + "\"" + "," +
							"\"" + rCtlData.MediaNo + "\"" + "," +
							"\"" + allRecordCount.ToString() + "\"" + "," +
							"\"" + createYmd + "\"" + "," +
							"\"" + rHdData.ErrItemCount.ToString() + "\"" + "";
						fr.WriteLine(hedBuf);


						// Code page 932 is Shift_JIS. Each line of tempFile is copied as a
						// ready-made record without parsing.
						using (steprd = new StreamReader(tempFile, System.Text.Encoding.GetEncoding(932))) {
							String wrText2;
							int iCount = 0;
							while ((wrText2 = steprd.ReadLine()) != null) {
								if (iCount + 1 > PAGE_MAX_ERROR && (iCount + 1) % PAGE_MAX_ERROR == 1) {
									fr.WriteLine(frPage);
									fr.WriteLine(hedBuf);
								}
								fr.WriteLine(wrText2);
								iCount++;
							}
							// T1 closes the PRR02 section after all copied lines.
							fr.WriteLine("\"" + "T1" + "\"" + "," +
							 "\"" + rHdData.ReceiveDate + "\"");   //処理日
						}
					}
					fr.WriteLine("E");

				}

				// Only 0 is returned; failures reach the caller as rethrown exceptions after a log
				// message.
				RepStatus = 0;

				return RepStatus;
			} catch (IOException e) {
				PUC73ComUtil.MsgLog("ＸＣＰファイル作成処理でIOエラーが発生しました。");
				throw e;

			} catch (Exception e) {
				PUC73ComUtil.MsgLog("ＸＣＰファイル作成処理が異常終了しました。");
				throw e;
			} finally {
				// ファイルクローズ
				if (fr != null)
					fr.Close();
				// The using blocks have already disposed these readers on normal paths; this block
				// also covers exits during reading.
				if (fR01 != null) {
					fR01.Close();
				}
				if (fR02 != null) {
					fR02.Close();
				}
				if (steprd != null) {
					steprd.Close();
				}
			}
		}
		#endregion

	}



	/// <summary>
	/// Modal-style progress window: two fixed messages, a progress bar and a cancel button.
	/// </summary>
	public class PUCG73 : System.Windows.Forms.Form {
		#region プロパティ
		/// <summary>
		/// volatile makes a write from the UI thread visible to code on another thread that reads
		/// the flag.
		/// </summary>
		public volatile bool canceled = false;
		#endregion

		private System.ComponentModel.IContainer components;
		public System.Windows.Forms.Button cmdCancel;
		public System.Windows.Forms.ProgressBar prgMessage3;
		private System.Windows.Forms.Label lblMessage1;
		#region event処理
		/// <summary>
		/// Only raises the flag. Because the button's DialogResult is Cancel, a form shown modally
		/// also closes on click.
		/// </summary>
		public void cmdCancel_Click(System.Object sender, System.EventArgs e) {
			canceled = true;
		}
		#endregion
		public PUCG73() {

			//
			// Windows フォーム デザイナ サポートに必要です。
			//
			InitializeComponent();
		}

		/// <summary>
		/// Disposes the designer component container before the base form cleanup.
		/// </summary>
		protected override void Dispose(bool disposing) {
			if (disposing && components != null) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region [Windows Form デザイナで生成されたコード] 
		private void InitializeComponent() {
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(PUCG73));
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
            //PUCG73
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
			this.Name = "PUCG73";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "受付チェック";
            this.Load += new System.EventHandler(this.PUCG73_Load);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
        private System.Windows.Forms.Label lblMessage2;

        /// <summary>
        /// Keeps the dialog on top, resets the progress bar and centres it on the screen,
        /// overriding the CenterParent start position.
        /// </summary>
        private void PUCG73_Load(object sender, EventArgs e) {
            TopMost = true;
            prgMessage3.Value = 0;
            this.Activate();
            this.CenterToScreen();
        }
        private void PUCG73_Closing()
        {
            // Application.Exit closes every open form and ends the message loops, not just this
            // dialog.
            Application.Exit();
        }
    }
}
