/*
 * Crawls the current map's site on a background thread and saves the URLs it finds. Clicking
 * Spider runs doSpider on a new thread: it loads the map's existing URLs, builds an indexer,
 * subscribes to its progress and done events and calls StartIndexing. Once that call returns, it
 * saves the URLs and writes the log unless the run was cancelled. The worker and the Stop button
 * share the cancelled flag and the idx field, and every control update is routed through UIThread.
 */
using System;
using System.Windows.Forms;
using System.Linq;
using CodeBridge;

using xml.core;
using xml.core.Indexer;
using xml.core.Url;
using xml.core.Maps;
using xml.indexer;
using xml.indexer.Maps;
using xml.indexer.MapWriters;
using xml.indexer.Indexer;

using System.Net.Http.Formatting;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Collections.Generic;

namespace XML_Windows
{
    public class Spider : Form
    {
        private TextBox txtProgress;
        private Button btnSpider;
        private System.Threading.Thread searchThread;
        private xml.indexer.Indexer.Indexer idx;
        private Button btnCancel;
        private TextBox txtUrls;

        public xml.core.Maps.MapSettings Map;

        private string progressText = "";

        /// <summary>
        /// Written by the Stop handler on the UI thread and read by the worker, both right after
        /// creating the indexer and again before saving.
        /// </summary>
        private bool cancelled = false;
        /// <summary>
        /// Guards urlcount and progressText, since progress callbacks may arrive concurrently while
        /// Map.MaxThreads is 20.
        /// </summary>
        private object countLock = new object();
        private long urlcount = 0;

        private bool isUpdating = false;

        private System.ComponentModel.IContainer components;

        public Spider()
        {
            InitializeComponent();
        }

        private void btnSpider_Click(object sender, EventArgs e)
        {
            cancelled = false;
            btnSpider.Enabled = false;
            btnCancel.Enabled = true;

            txtProgress.Text = "Spidering starting ....." + Environment.NewLine + txtProgress.Text;

            // Each click starts a fresh thread; btnSpider stays disabled until a run ends, so only
            // one crawl runs at a time.
            searchThread = new System.Threading.Thread(doSpider);
            searchThread.Start();

            GoogleStats.logEvent("Map", "SpiderMap", Map.Domain);
        }


        private void doSpider()
        {
            // WRITE objects....
            EditorManager writer = new EditorManager();
            // EXISTING objects....
            List<MapUrl> allUrls = writer.GetExistingUrls(Map.MapId);

            IndexerSettings indexerSettings = new IndexerSettings();
            indexerSettings.SpiderTimeout = 9999;
            indexerSettings.RequestTimeout = 99;
            idx = new xml.indexer.Indexer.Indexer(indexerSettings);
            // Stop may have been pressed before the indexer existed.
            if (cancelled) idx.StopIndexing();

            Map.MaxThreads = 20;

            idx.ProgressUpdate += idx_ProgressUpdate;
            idx.IndexingDone += idx_IndexingDone;

            // These settings are written onto the Map object passed in, so they stay on it after
            // this run.
            UsageProfile usageProfile = new UsageProfile();
            usageProfile.ExternalUrls = false;
            usageProfile.MaxUrls = 9999999;
            Map.Local = true;
            Map.usageProfile = usageProfile;


            idx.StartIndexing(Map, allUrls);

            // On cancel nothing is saved or logged, and btnSpider is re-enabled only through
            // IndexingDone.
            if (!cancelled)
            {
                this.UIThread(() =>
                {
                    txtProgress.Text = "Spidering complete." + Environment.NewLine + txtProgress.Text;
                    txtProgress.Text = "Saving." + Environment.NewLine + txtProgress.Text;
                });

                writer.SaveUrls(Map.MapId, idx.AllUrlsForSaving);

                MapWriter myMapWriter = new MapWriter();
                myMapWriter.writeLog(Helpers.AppPath, Map.OutputFolder, idx.log);

                this.UIThread(() =>
                {
                    txtProgress.Text = "Saving complete." + Environment.NewLine + txtProgress.Text;
                    btnSpider.Enabled = true;
                    new MapController().UpdateLastIndexed(Helpers.getUserId(), Map.MapId);
                });
            }
            
        }

        /// <summary>
        /// May be raised off the UI thread, so both button changes are marshalled.
        /// </summary>
        private void idx_IndexingDone(long SpiderSessionId)
        {
            this.UIThread(() => btnCancel.Enabled = false);
            this.UIThread(() => btnSpider.Enabled = true);
        }

        /// <summary>
        /// Null or empty input is returned unchanged; Truncate("abcdef", 3) gives "abc".
        /// </summary>
        public static string Truncate(string value, int maxLength)
        {
            if (string.IsNullOrEmpty(value)) return value;
            return value.Length <= maxLength ? value : value.Substring(0, maxLength);
        }

        private void idx_ProgressUpdate(string ProcessedUrl)
        {
            
            lock (countLock)
            {
                urlcount++;

                ProcessedUrl = Truncate(ProcessedUrl, 90);

                // Prepends the newest URL, and RemoveEmptyEntries keeps the initially empty
                // progressText from adding a blank line.
                var lines = (ProcessedUrl + Environment.NewLine + progressText).Split(new[] { Environment.NewLine }, StringSplitOptions.RemoveEmptyEntries);
                
                int ucount = lines.Length;
                // Keeps the 50 newest lines: with 60 lines, the last 10 (oldest) are dropped.
                if (ucount > 50) ucount = 50;
                progressText = string.Join(Environment.NewLine, lines, 0, ucount);

                // The lambdas read the fields when they run, so they may show later values than
                // this call produced.
                this.UIThread(() => txtUrls.Text = urlcount.ToString());
                this.UIThread(() => txtProgress.Text = progressText);
                this.UIThread(() => Application.DoEvents());

            }
            

            if (!isUpdating)
            {
                isUpdating = true;

                isUpdating = false;
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {

            btnCancel.Enabled = false;

            cancelled = true;

            txtProgress.Text = "Cancelling ...." + Environment.NewLine + txtProgress.Text;
            // idx is null if the worker has not built the indexer yet; doSpider then sees
            // cancelled and stops it itself.
            if (idx != null) idx.StopIndexing();

            txtProgress.Text = "Spidering stopped." + Environment.NewLine + txtProgress.Text;

        }



        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.txtProgress = new System.Windows.Forms.TextBox();
            this.btnSpider = new System.Windows.Forms.Button();
            this.btnCancel = new System.Windows.Forms.Button();
            this.txtUrls = new System.Windows.Forms.TextBox();
            this.SuspendLayout();
            // 
            // txtProgress
            // 
            this.txtProgress.BackColor = System.Drawing.Color.White;
            this.txtProgress.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtProgress.Dock = System.Windows.Forms.DockStyle.Top;
            this.txtProgress.Location = new System.Drawing.Point(0, 0);
            this.txtProgress.Multiline = true;
            this.txtProgress.Name = "txtProgress";
            this.txtProgress.ReadOnly = true;
            this.txtProgress.Size = new System.Drawing.Size(442, 297);
            this.txtProgress.TabIndex = 0;
            this.txtProgress.TabStop = false;
            // 
            // btnSpider
            // 
            this.btnSpider.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.btnSpider.FlatAppearance.BorderColor = System.Drawing.Color.Gray;
            this.btnSpider.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSpider.Image = global::XML_Windows.Properties.Resources.Index_8287_16x;
            this.btnSpider.Location = new System.Drawing.Point(356, 310);
            this.btnSpider.MinimumSize = new System.Drawing.Size(0, 26);
            this.btnSpider.Name = "btnSpider";
            this.btnSpider.Size = new System.Drawing.Size(72, 26);
            this.btnSpider.TabIndex = 24;
            this.btnSpider.Text = "Spider";
            this.btnSpider.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            this.btnSpider.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnSpider.UseVisualStyleBackColor = false;
            this.btnSpider.Click += new System.EventHandler(this.btnSpider_Click);
            // 
            // btnCancel
            // 
            this.btnCancel.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(224)))), ((int)(((byte)(224)))), ((int)(((byte)(224)))));
            this.btnCancel.Enabled = false;
            this.btnCancel.FlatAppearance.BorderColor = System.Drawing.Color.Gray;
            this.btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnCancel.Location = new System.Drawing.Point(264, 310);
            this.btnCancel.MinimumSize = new System.Drawing.Size(0, 26);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(72, 26);
            this.btnCancel.TabIndex = 25;
            this.btnCancel.Text = "Stop";
            this.btnCancel.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText;
            this.btnCancel.UseVisualStyleBackColor = false;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // txtUrls
            // 
            this.txtUrls.BackColor = System.Drawing.Color.White;
            this.txtUrls.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtUrls.Location = new System.Drawing.Point(12, 310);
            this.txtUrls.Multiline = true;
            this.txtUrls.Name = "txtUrls";
            this.txtUrls.ReadOnly = true;
            this.txtUrls.Size = new System.Drawing.Size(94, 26);
            this.txtUrls.TabIndex = 26;
            this.txtUrls.TabStop = false;
            // 
            // Spider
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(442, 348);
            this.Controls.Add(this.txtUrls);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.btnSpider);
            this.Controls.Add(this.txtProgress);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "Spider";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Spider";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
