/*
 * Reads option values from every SQL Server catalog listed in a pipe-delimited parameter and posts
 * them as one JSON array to the URL held in the settings. All of this happens inside the
 * constructor, and the application then exits. RaccogliOpzioniTabelle makes two passes over the
 * catalogs. The first uses NumeroRecordTabella to size the progress bar through
 * InizializzaProgress, and the second reads OpzioniGestionali rows and OpzioniPRD columns into
 * TabellaOpzione objects. Every connection string comes from ConnettiDB. The work runs on the UI
 * thread, so Application.DoEvents calls let the form repaint.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.IO;
using System.Net;
using System.Windows.Forms;
using Newtonsoft.Json;

namespace RaccoltaOpzioniClienti
{
    public class CaricamentoRaccoltaOpzioni : Form
    {
        public string stringaParametro = "";
        private IContainer components;
        private ProgressBar progressBar1;

        /// <summary>
        /// Show comes before the collection so the progress bar is visible while it runs.
        /// Application.Exit then follows whatever RaccogliOpzioniTabelle returns.
        /// </summary>
        public CaricamentoRaccoltaOpzioni(string Parametro)
        {
            InitializeComponent();
            Show();
            RaccogliOpzioniTabelle(Parametro);
            Application.Exit();
        }

        /// <summary>
        /// Example: ("srv", "DbA", "usr", "pwd") gives "Data Source=srv;Initial Catalog=DbA;User
        /// ID=usr;Password=pwd". The values are joined exactly as given.
        /// </summary>
        public string ConnettiDB(string dataSource, string initialCatalog, string userID, string password)
        {
            return "Data Source=" + dataSource + ";Initial Catalog=" + initialCatalog + ";User ID=" + userID +
                   ";Password=" + password;
        }

        /// <summary>
        /// With seColonne false it counts the rows of the table. With true it counts the rows in
        /// information_schema.columns whose table_name matches, which is the table's column count
        /// in the current catalog. The progress sizing needs the column count for OpzioniPRD
        /// because the second pass emits one item per column.
        /// </summary>
        public int NumeroRecordTabella(string nomeTabella, SqlConnection conn, bool seColonne)
        {
            var result = 0;

            string queryToExec;

            if (!seColonne)
            {
                // The name is bracket-quoted and any ']' is doubled, so "a]b" becomes [a]]b].
                queryToExec = "SELECT COUNT(*) FROM [" + (nomeTabella ?? "").Replace("]", "]]") + "]";
            }
            else
            {
                queryToExec = "SELECT COUNT(*) FROM information_schema.columns WHERE table_name = @nomeTabella";
            }

            var cmdrTabella = new SqlCommand(queryToExec, conn);
            if (seColonne)
            {
                cmdrTabella.Parameters.AddWithValue("@nomeTabella", (object) nomeTabella ?? DBNull.Value);
            }

            var rdrTabella = cmdrTabella.ExecuteReader();
            // COUNT(*) always yields one row, so the result of Read is not checked.
            rdrTabella.Read();

            try
            {
                // If the value does not parse as an int, the count becomes 0.
                result = int.Parse(rdrTabella.GetValue(0).ToString());
            }
            catch (Exception)
            {
                result = 0;
            }

            cmdrTabella.Dispose();
            rdrTabella.Close();

            return result;
        }

        /// <summary>
        /// The response body is read and discarded. A non-success HTTP status makes GetResponse
        /// throw a WebException, which the caller turns into a false result. An empty body only
        /// shows a message box and sends nothing.
        /// </summary>
        public void InviaRichiestaHTTP(string url, string bodyJSON)
        {
            if (bodyJSON != "")
            {
                var httpRequest = (HttpWebRequest) WebRequest.Create(url);
                httpRequest.ContentType = "application/json";
                httpRequest.Method = "POST";
                using (var streamWriter = new StreamWriter(httpRequest.GetRequestStream()))
                {
                    Application.DoEvents();
                    streamWriter.Write(bodyJSON);
                }

                using (var streamReader = new StreamReader(httpRequest.GetResponse().GetResponseStream()))
                {
                    streamReader.ReadToEnd();
                }
            }
            else
            {
                MessageBox.Show("Attenzione, il body della richiesta sembra essere vuoto!");
            }
        }

        /// <summary>
        /// Resets the bar to the range 0..max with step 1, then pumps messages so the new state is
        /// painted.
        /// </summary>
        public void InizializzaProgress(ProgressBar progressBar, int max)
        {
            progressBar.InitializeLifetimeService();
            progressBar.Value = 0;
            progressBar.Maximum = max;
            progressBar.Minimum = 0;
            progressBar.Step = 1;

            Application.DoEvents();

            progressBar.Refresh();
        }

        /// <summary>
        /// Parametro has the form "Versione|connection|cat1;cat2". The connection part is split on
        /// ':', and fields 1, 3 and 4 are used as data source, user and password. Example:
        /// "v1|x:srv:y:usr:pwd|DbA;DbB" targets srv as usr/pwd on catalogs DbA and DbB. Returns
        /// false on an empty parameter, on any exception outside the per-catalog handlers, or when
        /// the HTTP post fails.
        /// </summary>
        public bool RaccogliOpzioniTabelle(string Parametro)
        {
            var elencoCataloghi = "";
            var stringaParametro = "";
            var Versione = "";
            var urlWSBackOffice = Properties.Settings.Default.UrlWSBackOffice;
            string[] cataloghi;
            string[] parametriConnessione;
            int j;
            int h;
            var ContaRi = 0;
            // The progress maximum starts at 1, gets the catalog count added, and then gets the
            // counts. Example: two catalogs, each with 5 option rows and 3 OpzioniPRD columns,
            // gives i = 1 + 2 + 2 × 8 = 19, while ContaRi reaches only 16.
            var i = 1;
            var ok = true;

            var listaTabelle = new List<TabellaOpzione>();

            if (Parametro != "")
            {
                Application.DoEvents();

                try
                {
                    var daElaborareSplit = Parametro.Split('|');

                    Versione = daElaborareSplit[0];
                    stringaParametro = daElaborareSplit[1];
                    elencoCataloghi = daElaborareSplit[2];

                    parametriConnessione = stringaParametro.Split(':');
                    cataloghi = elencoCataloghi.Split(';');

                    i += cataloghi.Length;

                    j = 0;
                    while (j < cataloghi.Length)
                    {
                        stringaParametro = ConnettiDB(parametriConnessione[1],
                            cataloghi[j],
                            parametriConnessione[3],
                            parametriConnessione[4]);

                        var conn = new SqlConnection(stringaParametro);
                        // In the first pass, a catalog that fails to open or count is skipped and
                        // adds nothing to the maximum.
                        try
                        {
                            conn.Open();

                            i += NumeroRecordTabella("OpzioniGestionali", conn, false) +
                                 NumeroRecordTabella("OpzioniPRD", conn, true);

                            conn.Close();
                        }
                        catch
                        {
                        }
                        finally
                        {
                            conn.Dispose();
                        }

                        j = j + 1;
                    }

                    ContaRi = 0;
                    InizializzaProgress(progressBar1, i);

                    j = 0;
                    while (j < cataloghi.Length)
                    {
                        stringaParametro = ConnettiDB(parametriConnessione[1],
                            cataloghi[j],
                            parametriConnessione[3],
                            parametriConnessione[4]);

                        var conn = new SqlConnection(stringaParametro);
                        // Only SqlException is absorbed per catalog. Any other exception jumps to
                        // the outer catch, abandons the remaining catalogs and the post, and
                        // yields false.
                        try
                        {
                            conn.Open();

                            var cmdrTabella = new SqlCommand("SELECT ChiaveOpzione, Opzione FROM OpzioniGestionali",
                                conn);
                            var rdrTabella = cmdrTabella.ExecuteReader();
                            while (rdrTabella.Read())
                            {
                                Application.DoEvents();

                                var temp = new TabellaOpzione();
                                temp.CompilaCampi(Versione, cataloghi[j], "OpzioniGestionali",
                                    rdrTabella.GetValue(0).ToString(), rdrTabella.GetValue(1).ToString());
                                listaTabelle.Add(temp);

                                ContaRi = ContaRi + 1;
                                // Setting Value above Maximum throws, for example if rows were
                                // added between the two passes. That exception is not a
                                // SqlException, so it ends the whole run with false.
                                progressBar1.Value = ContaRi;
                                progressBar1.Refresh();
                            }

                            rdrTabella.Close();
                            cmdrTabella.Dispose();

                            cmdrTabella = new SqlCommand("SELECT * FROM OpzioniPRD", conn);
                            rdrTabella = cmdrTabella.ExecuteReader();
                            h = 0;
                            // Only the first row of OpzioniPRD is read, with each column becoming
                            // one item keyed by its column name. If the table has no rows,
                            // GetValue throws an InvalidOperationException, which reaches the
                            // outer catch.
                            rdrTabella.Read();
                            while (h < rdrTabella.FieldCount)
                            {
                                Application.DoEvents();

                                var temp = new TabellaOpzione();
                                temp.CompilaCampi(Versione, cataloghi[j], "OpzioniPRD",
                                    rdrTabella.GetName(h), rdrTabella.GetValue(h).ToString());
                                listaTabelle.Add(temp);

                                h = h + 1;

                                ContaRi = ContaRi + 1;
                                progressBar1.Value = ContaRi;
                                progressBar1.Refresh();
                            }

                            conn.Close();
                            cmdrTabella.Dispose();
                            rdrTabella.Close();
                        }
                        catch (SqlException)
                        {
                        }
                        finally
                        {
                            conn.Dispose();
                        }

                        j = j + 1;
                    }

                    if (ok)
                    {
                        Application.DoEvents();

                        var Contenuto = JsonConvert.SerializeObject(listaTabelle);

                        // Serializing a list always yields at least "[]", so an empty collection
                        // is still posted.
                        if (Contenuto != "")
                        {
                            try
                            {
                                Application.DoEvents();

                                InviaRichiestaHTTP(urlWSBackOffice, Contenuto);
                            }
                            catch (Exception)
                            {
                                ok = false;
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    ok = false;
                }
            }
            else
            {
                ok = false;
            }

            if (ok)
            {
                // On success the bar is filled completely, because the maximum exceeds the number
                // of items processed.
                progressBar1.Value = progressBar1.Maximum;
            }

            return ok;
        }

        /// <summary>
        ///     Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        ///     Required method for Designer support - do not modify
        ///     the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources =
                new System.ComponentModel.ComponentResourceManager(typeof(CaricamentoRaccoltaOpzioni));
            this.progressBar1 = new System.Windows.Forms.ProgressBar();
            this.SuspendLayout();

            // 
            // progressBar1
            // 
            this.progressBar1.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.progressBar1.Location = new System.Drawing.Point(12, 27);
            this.progressBar1.Name = "progressBar1";
            this.progressBar1.Size = new System.Drawing.Size(353, 21);
            this.progressBar1.TabIndex = 18;

            // 
            // CaricamentoRaccoltaOpzioni
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(255, 192, 192, 255);
            this.ClientSize = new System.Drawing.Size(374, 68);
            this.Controls.Add(this.progressBar1);
            this.Icon = (System.Drawing.Icon) resources.GetObject("$this.Icon");
            this.Name = "CaricamentoRaccoltaOpzioni";
            this.Text = "Raccolta Opzioni";
            this.ResumeLayout(false);
        }
    }
}
