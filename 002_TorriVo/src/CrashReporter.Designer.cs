using System;
using System.Windows.Forms;
using System.ComponentModel;
using System.Collections.Generic;
using System.Drawing;

namespace TorriVo
{
    public partial class CrashReporter : System.Windows.Forms.Form
    {

        //Form overrides dispose to clean up the component list.
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }


        //Required by the Windows Form Designer
        private System.ComponentModel.IContainer components;

        //NOTE: The following procedure is required by the Windows Form Designer
        //It can be modified using the Windows Form Designer.  
        //Do not modify it using the code editor.
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new ComponentResourceManager(typeof(CrashReporter));
            this.panel1 = new System.Windows.Forms.Panel();
            this.pictureBoxErr = new System.Windows.Forms.PictureBox();
            this.labelInfo = new System.Windows.Forms.Label();
            this.panelDevider = new System.Windows.Forms.Panel();
            this.tabControl1 = new System.Windows.Forms.TabControl();
            this.tabPage_General = new System.Windows.Forms.TabPage();
            this.panel_checkForUpdates = new System.Windows.Forms.Panel();
            this.progBar_checkForUpdates = new System.Windows.Forms.ProgressBar();
            this.lbl_checkingForUpdates = new System.Windows.Forms.Label();
            this.panel3 = new System.Windows.Forms.Panel();
            this.label1 = new System.Windows.Forms.Label();
            this.textBoxUserEmail = new System.Windows.Forms.TextBox();
            this.textBoxUserReport = new System.Windows.Forms.TextBox();
            this.label5 = new System.Windows.Forms.Label();
            this.label4 = new System.Windows.Forms.Label();
            this.textBoxUserName = new System.Windows.Forms.TextBox();
            this.lv_General = new System.Windows.Forms.ListView();
            this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
            this.tabPage_Exception = new System.Windows.Forms.TabPage();
            this.lv_Exception = new System.Windows.Forms.ListView();
            this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
            this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
            this.tabPage_StackTrace = new System.Windows.Forms.TabPage();
            this.textBoxStackTrace = new System.Windows.Forms.TextBox();
            this.tabPage_EventLog = new System.Windows.Forms.TabPage();
            this.textBoxEventLog = new System.Windows.Forms.TextBox();
            this.panel2 = new System.Windows.Forms.Panel();
            this.checkBoxRestart = new System.Windows.Forms.CheckBox();
            this.buttonSend = new System.Windows.Forms.Button();
            this.buttonDontSend = new System.Windows.Forms.Button();
            this.panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)this.pictureBoxErr).BeginInit();
            this.tabControl1.SuspendLayout();
            this.tabPage_General.SuspendLayout();
            this.panel_checkForUpdates.SuspendLayout();
            this.panel3.SuspendLayout();
            this.tabPage_Exception.SuspendLayout();
            this.tabPage_StackTrace.SuspendLayout();
            this.tabPage_EventLog.SuspendLayout();
            this.panel2.SuspendLayout();
            this.SuspendLayout();
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.Color.White;
            this.panel1.Controls.Add(this.pictureBoxErr);
            this.panel1.Controls.Add(this.labelInfo);
            resources.ApplyResources(this.panel1, "panel1");
            this.panel1.Name = "panel1";
            // 
            // pictureBoxErr
            // 
            resources.ApplyResources(this.pictureBoxErr, "pictureBoxErr");
            this.pictureBoxErr.Name = "pictureBoxErr";
            this.pictureBoxErr.TabStop = false;
            // 
            // labelInfo
            // 
            resources.ApplyResources(this.labelInfo, "labelInfo");
            this.labelInfo.Name = "labelInfo";
            // 
            // panelDevider
            // 
            this.panelDevider.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.panelDevider, "panelDevider");
            this.panelDevider.Name = "panelDevider";
            // 
            // tabControl1
            // 
            resources.ApplyResources(this.tabControl1, "tabControl1");
            this.tabControl1.Controls.Add(this.tabPage_General);
            this.tabControl1.Controls.Add(this.tabPage_Exception);
            this.tabControl1.Controls.Add(this.tabPage_StackTrace);
            this.tabControl1.Controls.Add(this.tabPage_EventLog);
            this.tabControl1.Name = "tabControl1";
            this.tabControl1.SelectedIndex = 0;
            // 
            // tabPage_General
            // 
            this.tabPage_General.BackColor = System.Drawing.SystemColors.Control;
            this.tabPage_General.Controls.Add(this.panel_checkForUpdates);
            this.tabPage_General.Controls.Add(this.panel3);
            this.tabPage_General.Controls.Add(this.lv_General);
            resources.ApplyResources(this.tabPage_General, "tabPage_General");
            this.tabPage_General.Name = "tabPage_General";
            // 
            // panel_checkForUpdates
            // 
            resources.ApplyResources(this.panel_checkForUpdates, "panel_checkForUpdates");
            this.panel_checkForUpdates.Controls.Add(this.progBar_checkForUpdates);
            this.panel_checkForUpdates.Controls.Add(this.lbl_checkingForUpdates);
            this.panel_checkForUpdates.Name = "panel_checkForUpdates";
            // 
            // progBar_checkForUpdates
            // 
            resources.ApplyResources(this.progBar_checkForUpdates, "progBar_checkForUpdates");
            this.progBar_checkForUpdates.Name = "progBar_checkForUpdates";
            this.progBar_checkForUpdates.Style = ProgressBarStyle.Marquee;
            // 
            // lbl_checkingForUpdates
            // 
            resources.ApplyResources(this.lbl_checkingForUpdates, "lbl_checkingForUpdates");
            this.lbl_checkingForUpdates.Name = "lbl_checkingForUpdates";
            // 
            // panel3
            // 
            this.panel3.Controls.Add(this.label1);
            this.panel3.Controls.Add(this.textBoxUserEmail);
            this.panel3.Controls.Add(this.textBoxUserReport);
            this.panel3.Controls.Add(this.label5);
            this.panel3.Controls.Add(this.label4);
            this.panel3.Controls.Add(this.textBoxUserName);
            resources.ApplyResources(this.panel3, "panel3");
            this.panel3.Name = "panel3";
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // textBoxUserEmail
            // 
            resources.ApplyResources(this.textBoxUserEmail, "textBoxUserEmail");
            this.textBoxUserEmail.Name = "textBoxUserEmail";
            // 
            // textBoxUserReport
            // 
            resources.ApplyResources(this.textBoxUserReport, "textBoxUserReport");
            this.textBoxUserReport.Name = "textBoxUserReport";
            // 
            // label5
            // 
            resources.ApplyResources(this.label5, "label5");
            this.label5.Name = "label5";
            // 
            // label4
            // 
            resources.ApplyResources(this.label4, "label4");
            this.label4.Name = "label4";
            // 
            // textBoxUserName
            // 
            resources.ApplyResources(this.textBoxUserName, "textBoxUserName");
            this.textBoxUserName.Name = "textBoxUserName";
            // 
            // lv_General
            // 
            resources.ApplyResources(this.lv_General, "lv_General");
            this.lv_General.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader1,
            this.columnHeader3});
            this.lv_General.Name = "lv_General";
            this.lv_General.UseCompatibleStateImageBehavior = false;
            this.lv_General.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader1
            // 
            resources.ApplyResources(this.columnHeader1, "columnHeader1");
            // 
            // columnHeader3
            // 
            resources.ApplyResources(this.columnHeader3, "columnHeader3");
            // 
            // tabPage_Exception
            // 
            this.tabPage_Exception.Controls.Add(this.lv_Exception);
            resources.ApplyResources(this.tabPage_Exception, "tabPage_Exception");
            this.tabPage_Exception.Name = "tabPage_Exception";
            this.tabPage_Exception.UseVisualStyleBackColor = true;
            // 
            // lv_Exception
            // 
            this.lv_Exception.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
            this.columnHeader2,
            this.columnHeader4});
            resources.ApplyResources(this.lv_Exception, "lv_Exception");
            this.lv_Exception.Name = "lv_Exception";
            this.lv_Exception.UseCompatibleStateImageBehavior = false;
            this.lv_Exception.View = System.Windows.Forms.View.Details;
            // 
            // columnHeader2
            // 
            resources.ApplyResources(this.columnHeader2, "columnHeader2");
            // 
            // columnHeader4
            // 
            resources.ApplyResources(this.columnHeader4, "columnHeader4");
            // 
            // tabPage_StackTrace
            // 
            this.tabPage_StackTrace.Controls.Add(this.textBoxStackTrace);
            resources.ApplyResources(this.tabPage_StackTrace, "tabPage_StackTrace");
            this.tabPage_StackTrace.Name = "tabPage_StackTrace";
            this.tabPage_StackTrace.UseVisualStyleBackColor = true;
            // 
            // textBoxStackTrace
            // 
            resources.ApplyResources(this.textBoxStackTrace, "textBoxStackTrace");
            this.textBoxStackTrace.Name = "textBoxStackTrace";
            this.textBoxStackTrace.ReadOnly = true;
            // 
            // tabPage_EventLog
            // 
            this.tabPage_EventLog.Controls.Add(this.textBoxEventLog);
            resources.ApplyResources(this.tabPage_EventLog, "tabPage_EventLog");
            this.tabPage_EventLog.Name = "tabPage_EventLog";
            this.tabPage_EventLog.UseVisualStyleBackColor = true;
            // 
            // textBoxEventLog
            // 
            resources.ApplyResources(this.textBoxEventLog, "textBoxEventLog");
            this.textBoxEventLog.Name = "textBoxEventLog";
            this.textBoxEventLog.ReadOnly = true;
            // 
            // panel2
            // 
            this.panel2.Controls.Add(this.checkBoxRestart);
            this.panel2.Controls.Add(this.buttonSend);
            this.panel2.Controls.Add(this.buttonDontSend);
            resources.ApplyResources(this.panel2, "panel2");
            this.panel2.Name = "panel2";
            // 
            // checkBoxRestart
            // 
            resources.ApplyResources(this.checkBoxRestart, "checkBoxRestart");
            this.checkBoxRestart.Name = "checkBoxRestart";
            this.checkBoxRestart.UseVisualStyleBackColor = true;
            // 
            // buttonSend
            // 
            resources.ApplyResources(this.buttonSend, "buttonSend");
            this.buttonSend.Name = "buttonSend";
            this.buttonSend.UseVisualStyleBackColor = true;
            this.buttonSend.Click += new System.EventHandler(this.buttonSend_Click);
            // 
            // buttonDontSend
            // 
            resources.ApplyResources(this.buttonDontSend, "buttonDontSend");
            this.buttonDontSend.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.buttonDontSend.Name = "buttonDontSend";
            this.buttonDontSend.UseVisualStyleBackColor = true;
            this.buttonDontSend.Click += new System.EventHandler(this.buttonDontSend_Click);
            // 
            // CrashReporter
            // 
            this.AcceptButton = this.buttonSend;
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.buttonDontSend;
            this.Controls.Add(this.panel2);
            this.Controls.Add(this.tabControl1);
            this.Controls.Add(this.panelDevider);
            this.Controls.Add(this.panel1);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CrashReporter";
            this.TopMost = true;
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.ErrorDlg_FormClosed);
            this.Shown += new System.EventHandler(this.CrashReporter_Shown);
            this.panel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)this.pictureBoxErr).EndInit();
            this.tabControl1.ResumeLayout(false);
            this.tabPage_General.ResumeLayout(false);
            this.panel_checkForUpdates.ResumeLayout(false);
            this.panel_checkForUpdates.PerformLayout();
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            this.tabPage_Exception.ResumeLayout(false);
            this.tabPage_StackTrace.ResumeLayout(false);
            this.tabPage_StackTrace.PerformLayout();
            this.tabPage_EventLog.ResumeLayout(false);
            this.tabPage_EventLog.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.ResumeLayout(false);

        }
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Label labelInfo;
        private System.Windows.Forms.Panel panelDevider;
        private System.Windows.Forms.TabControl tabControl1;
        private System.Windows.Forms.TabPage tabPage_General;
        private System.Windows.Forms.ListView lv_General;
        private System.Windows.Forms.ColumnHeader columnHeader1;
        private System.Windows.Forms.ColumnHeader columnHeader3;
        private System.Windows.Forms.TabPage tabPage_Exception;
        private System.Windows.Forms.ListView lv_Exception;
        private System.Windows.Forms.ColumnHeader columnHeader2;
        private System.Windows.Forms.ColumnHeader columnHeader4;
        private System.Windows.Forms.TabPage tabPage_StackTrace;
        private System.Windows.Forms.TextBox textBoxStackTrace;
        private System.Windows.Forms.TabPage tabPage_EventLog;
        private System.Windows.Forms.TextBox textBoxEventLog;
        private System.Windows.Forms.Panel panel2;
        private System.Windows.Forms.CheckBox checkBoxRestart;
        private System.Windows.Forms.Button buttonSend;
        private System.Windows.Forms.Button buttonDontSend;
        private System.Windows.Forms.PictureBox pictureBoxErr;
        private System.Windows.Forms.TextBox textBoxUserEmail;
        private System.Windows.Forms.Label label5;
        private System.Windows.Forms.TextBox textBoxUserName;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.TextBox textBoxUserReport;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.Panel panel_checkForUpdates;
        private System.Windows.Forms.ProgressBar progBar_checkForUpdates;
        private System.Windows.Forms.Label lbl_checkingForUpdates;

        #region GetTickCount
        //--------------------------------------------------------------------------
        // The same 32-bit counter as kernel32's GetTickCount, which Mono does not have.
        internal static UInt32 GetTickCount() { return unchecked((UInt32)Environment.TickCount); }
        #endregion


    }
}
