/*
 * A Windows Forms editor that lists the stored procedures of one database, shows the chosen
 * procedure's definition text in a multiline box, and runs the edited text back against the
 * server. The constructor stores a database name, a connection string and a switch between SQL
 * Server and ODBC. Each handler opens its own short-lived connection from those fields, and
 * catches and reports its own errors in a message box. Loading the form fills the combo box,
 * choosing an entry fetches its text, and Update executes whatever the box holds.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Data;
using System.Data.Odbc;

namespace SPEditor
{
    public class frmMain : Form
    {
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.ComboBox cmbSP;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox txtSP;
        private System.Windows.Forms.Button btnUpdate;
        private System.Windows.Forms.Button btnClose;
        private string m_sDBName = "";
        private string m_sConnString = "";
        /// <summary>
        /// When true, every handler uses System.Data.SqlClient; when false it uses ODBC and reads
        /// the PROCEDURES catalog views.
        /// </summary>
        private bool m_bSQL = true;
        /// <summary>
        /// ConnectInfo needs at least three entries: database name, connection string and a flag.
        /// Only the exact string "1" selects SQL Server, so "0", "true" or "" all pick ODBC. Fewer
        /// than three entries throw IndexOutOfRangeException before the form is usable.
        /// </summary>
        public frmMain(string[] ConnectInfo)
        {
            InitializeComponent();
            m_sDBName = ConnectInfo[0];
            m_sConnString = ConnectInfo[1];
            m_bSQL = ConnectInfo[2]=="1";
        }
        #region "Component Designer generated code"

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private void InitializeComponent()
        {
            this.cmbSP = new System.Windows.Forms.ComboBox();
            this.label1 = new System.Windows.Forms.Label();
            this.txtSP = new System.Windows.Forms.TextBox();
            this.btnUpdate = new System.Windows.Forms.Button();
            this.btnClose = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // cmbSP
            // 
            this.cmbSP.FormattingEnabled = true;
            this.cmbSP.Location = new System.Drawing.Point(116, 12);
            this.cmbSP.Name = "cmbSP";
            this.cmbSP.Size = new System.Drawing.Size(790, 21);
            this.cmbSP.TabIndex = 0;
            this.cmbSP.SelectedIndexChanged += new System.EventHandler(this.cmbSP_SelectedIndexChanged);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(12, 15);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(98, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Stored Procedures:";
            // 
            // txtSP
            // 
            this.txtSP.Location = new System.Drawing.Point(15, 53);
            this.txtSP.Multiline = true;
            this.txtSP.Name = "txtSP";
            this.txtSP.ScrollBars = System.Windows.Forms.ScrollBars.Both;
            this.txtSP.Size = new System.Drawing.Size(891, 614);
            this.txtSP.TabIndex = 2;
            // 
            // btnUpdate
            // 
            this.btnUpdate.Location = new System.Drawing.Point(750, 686);
            this.btnUpdate.Name = "btnUpdate";
            this.btnUpdate.Size = new System.Drawing.Size(75, 23);
            this.btnUpdate.TabIndex = 3;
            this.btnUpdate.Text = "Update";
            this.btnUpdate.UseVisualStyleBackColor = true;
            this.btnUpdate.Click += new System.EventHandler(this.btnUpdate_Click);
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(831, 686);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(75, 23);
            this.btnClose.TabIndex = 4;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(923, 725);
            this.Controls.Add(this.btnClose);
            this.Controls.Add(this.btnUpdate);
            this.Controls.Add(this.txtSP);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.cmbSP);
            this.Name = "frmMain";
            this.Text = "SP Editor";
            this.Load += new System.EventHandler(this.Form_Load);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
        #region "SPEditor code"

        /// <summary>
        /// The outer try catches failures to open the connection, such as a bad connection string,
        /// and closes the form. The inner try catches query failures and leaves the form open with
        /// whatever list was loaded.
        /// </summary>
        private void Form_Load(System.Object eventSender, System.EventArgs eventArgs)
        {
            //  This is the code that runs when an event handler (by association) calls.
            string sQuery = "";
            try
            {
                if (m_bSQL)
                {
                    using (System.Data.SqlClient.SqlConnection con = new System.Data.SqlClient.SqlConnection(m_sConnString))
                    {
                        con.Open();
                        try
                        {

                            // Wrapping the name in brackets and doubling each "]" keeps it one
                            // quoted identifier in the three-part name. For example, "My]DB"
                            // becomes "[My]]DB]", and null becomes "[]".
                            string sDBName = "[" + (m_sDBName ?? "").Replace("]", "]]") + "]";
                            sQuery = "select * from " + sDBName + ".information_schema.routines where routine_type = 'Procedure'";
                            System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand(sQuery, con);
                            // CloseConnection makes reader.Close also close con, so the pool is
                            // cleared after the reader has released the connection.
                            System.Data.SqlClient.SqlDataReader reader = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
                            // Form_Load runs once per form, so the list starts empty and each
                            // matching routine adds one entry from its SPECIFIC_NAME column.
                            while (reader.Read())
                            {
                                cmbSP.Items.Add(reader["SPECIFIC_NAME"]);
                            }
                            reader.Close();
                            // Clearing the pool for this connection string makes the next handler
                            // open a new physical connection.
                            System.Data.SqlClient.SqlConnection.ClearPool(con);
                        }
                        catch (Exception ex)
                        {
                            con.Close();
                            System.Data.SqlClient.SqlConnection.ClearPool(con);
                            MessageBox.Show("Failed to load list of StoredProcedures with error " + ex.Message);
                        }
                    }
                }
                else
                {
                    using (OdbcConnection con = new OdbcConnection(m_sConnString))
                    {
                        con.Open();
                        try
                        {
                            // ODBC binds "?" markers by position, not by the name given to
                            // AddWithValue, so the single parameter fills the schema filter.
                            sQuery = "SELECT PROCEDURE_NAME FROM PROCEDURES WHERE SCHEMA_NAME = ?";
                            OdbcCommand cmd = new OdbcCommand(sQuery, con);
                            cmd.Parameters.AddWithValue("schema", m_sDBName ?? "");
                            OdbcDataReader reader = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
                            cmbSP.Items.Clear();
                            while (reader.Read())
                            {
                                cmbSP.Items.Add(reader.GetString(0));
                            }
                            reader.Close();
                            con.Close();
                        }
                        catch (Exception ex)
                        {
                            con.Close();
                            MessageBox.Show("Failed to load list of StoredProcedures with error " + ex.Message);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Failed to Connect to DB with error : " + ex.Message);
                this.Close();
            }
        }
        /// <summary>
        /// Runs whenever the selection changes and looks up the procedure by the combo box's
        /// displayed text. sText stays empty when no row comes back or a query fails, so the box is
        /// then cleared.
        /// </summary>
        private void cmbSP_SelectedIndexChanged(System.Object eventSender, System.EventArgs eventArgs)
        {
            //  This is the code that runs when an event handler (by association) calls.
            string sQuery = "";
            string sText = "";
            if (m_bSQL)
            {
                using (System.Data.SqlClient.SqlConnection con = new System.Data.SqlClient.SqlConnection(m_sConnString))
                {
                    try
                    {
                        con.Open();
                        // Switching the session database makes OBJECT_ID resolve names inside
                        // m_sDBName rather than the connection string's default database.
                        con.ChangeDatabase(m_sDBName);
                        // The prefix is joined on the server, so the name never becomes part of
                        // the SQL text. For example, "GetOrders" looks up "dbo.GetOrders". An
                        // unknown name yields NULL, and DBNull.ToString() gives an empty string.
                        sQuery = "SELECT OBJECT_DEFINITION (OBJECT_ID(N'dbo.' + @name)) text";
                        System.Data.SqlClient.SqlCommand cmd = new System.Data.SqlClient.SqlCommand(sQuery, con);
                        cmd.Parameters.AddWithValue("@name", cmbSP.Text ?? "");
                        System.Data.SqlClient.SqlDataReader reader = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
                        // If more than one row came back, only the last row's text would be kept.
                        while (reader.Read())
                        {
                            sText = reader["text"].ToString();
                        }
                        reader.Close();
                        System.Data.SqlClient.SqlConnection.ClearPool(con);
                    }
                    catch (Exception ex)
                    {
                        con.Close();
                        System.Data.SqlClient.SqlConnection.ClearPool(con);
                        MessageBox.Show("Failed to load Stored Procedure with error " + ex.Message);
                    }
                }
            }
            else
            {
                using (OdbcConnection con = new OdbcConnection(m_sConnString))
                {
                    try
                    {
                        con.Open();
                        // The two markers are bound in the order the parameters are added: schema
                        // first, then name. Swapping the AddWithValue calls would swap the
                        // filters.
                        sQuery = "SELECT DEFINITION FROM SYS.PROCEDURES WHERE SCHEMA_NAME = ? and PROCEDURE_NAME = ?";
                        OdbcCommand cmd = new OdbcCommand(sQuery, con);
                        cmd.Parameters.AddWithValue("schema", m_sDBName ?? "");
                        cmd.Parameters.AddWithValue("name", cmbSP.Text ?? "");
                        OdbcDataReader reader = cmd.ExecuteReader(System.Data.CommandBehavior.CloseConnection);
                        while (reader.Read())
                        {
                            sText = reader["DEFINITION"].ToString();
                        }
                        reader.Close();
                    }
                    catch (Exception ex)
                    {
                        con.Close();
                        MessageBox.Show("Failed to load Stored Procedure with error " + ex.Message);
                    }
                }
            }
            // Focus and a zero selection length leave the loaded text unhighlighted, so a
            // keystroke does not replace it.
            txtSP.Text = sText;
            txtSP.Focus();
            txtSP.SelectionLength = 0;
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        /// <summary>
        /// The whole text box is sent as one command with no parameters. The success message
        /// appears only if ExecuteNonQuery returns without throwing.
        /// </summary>
        private void btnUpdate_Click(object sender, EventArgs e)
        {
            if (m_bSQL)
            {
                using (System.Data.SqlClient.SqlConnection con = new System.Data.SqlClient.SqlConnection(m_sConnString))
                {
                    try
                    {
                        con.Open();
                        // The text runs in m_sDBName, the same database its definition was read
                        // from.
                        con.ChangeDatabase(m_sDBName);
                        System.Data.SqlClient.SqlCommand cmd = con.CreateCommand();
                        cmd.CommandText = this.txtSP.Text;
                        cmd.ExecuteNonQuery();
                        con.Close();
                        MessageBox.Show("The StoredProcedure successfully updated");
                        System.Data.SqlClient.SqlConnection.ClearPool(con);
                    }
                    catch (Exception ex)
                    {
                        con.Close();
                        System.Data.SqlClient.SqlConnection.ClearPool(con);
                        MessageBox.Show("Failed to Update StoredProcedure with error " + ex.Message);
                    }
                }
            }
            else
            {
                using (OdbcConnection con = new OdbcConnection(m_sConnString))
                {
                    try
                    {
                        con.Open();
                        OdbcCommand cmd = con.CreateCommand();
                        cmd.CommandText = txtSP.Text;
                        cmd.ExecuteNonQuery();
                        con.Close();
                        MessageBox.Show("The StoredProcedure successfully updated");
                    }
                    catch (Exception ex)
                    {
                        // No explicit Close is needed here because leaving the using block
                        // disposes con.
                        MessageBox.Show("Failed to Update StoredProcedure with error " + ex.Message);
                    }
                }
            }


        }
        #endregion
    }
}
