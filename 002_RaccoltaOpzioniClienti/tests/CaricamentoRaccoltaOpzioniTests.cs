/*
 * These end-to-end tests for CaricamentoRaccoltaOpzioni build SQLite catalog files with the
 * sqlite3 tool and reach them through the local TDS server via SqlConnection. They then read the
 * JSON that the local HTTP listener saved from the back-office POST. The collection parameter has
 * three '|' parts: the version, a ':'-separated connection part that carries the server, 'sa' and
 * 'pw', and a ';'-separated list of catalogs. Settings.Default is shared within the process, so
 * both tests that post set UrlWSBackOffice first.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using Xunit;

namespace RaccoltaOpzioniClienti.Tests
{
    // Dal comando di test: il display Xvfb, il sostituto di SQL Server su SQL_PORT con i cataloghi in SQL_DATI,
    // il sostituto del back office su BACKOFFICE_PORT che scrive cio' che riceve in BACKOFFICE_DATI.
    public class CaricamentoRaccoltaOpzioniTests
    {
        /// <summary>
        /// This is SqlConnection's host,port form. It adds no ':' to the connection part of the
        /// parameters below.
        /// </summary>
        private static readonly string DataSource = "127.0.0.1," + Environment.GetEnvironmentVariable("SQL_PORT");
        /// <summary>
        /// This is the folder where the back-office listener writes each POST body as a new file.
        /// </summary>
        private static readonly string Ricevuti = Environment.GetEnvironmentVariable("BACKOFFICE_DATI");

        /// <summary>
        /// The script holds three key/value rows in OpzioniGestionali and one row in OpzioniPRD
        /// whose column names become the keys, as the expected results below show.
        /// </summary>
        private const string Catalogo = "CREATE TABLE OpzioniGestionali(ChiaveOpzione TEXT, Opzione TEXT); " +
                                        "INSERT INTO OpzioniGestionali VALUES ('A', '1'), ('B', '2'), ('C', '3'); " +
                                        "CREATE TABLE OpzioniPRD(Colore TEXT, Taglia TEXT); " +
                                        "INSERT INTO OpzioniPRD VALUES ('rosso', '42');";

        private static void CreaCatalogo(string nome, string sql)
        {
            var file = Path.Combine(Environment.GetEnvironmentVariable("SQL_DATI"), nome + ".db");
            // Removing an earlier file keeps a rerun from failing on CREATE TABLE or duplicating
            // rows.
            File.Delete(file);
            using (var sqlite3 = Process.Start(new ProcessStartInfo("sqlite3", "\"" + file + "\" \"" + sql + "\"") { UseShellExecute = false }))
            {
                // Waiting for sqlite3 to exit ensures the file is complete before connecting,
                // because the SQL server refuses logins to catalogs without a file.
                sqlite3.WaitForExit();
            }
        }

        [Theory]
        [InlineData("")]
        [InlineData("1.0|x:127.0.0.1:x:sa:pw")]
        public void RaccogliOpzioniTabelle_ParametroIncompleto_RestituisceFalse(string parametro)
        {
            var form = new CaricamentoRaccoltaOpzioni("");

            Assert.False(form.RaccogliOpzioniTabelle(parametro));
        }

        [Fact]
        public void NumeroRecordTabella_ContaRigheOColonne()
        {
            CreaCatalogo("CONTA", Catalogo);
            var form = new CaricamentoRaccoltaOpzioni("");

            using (var conn = new SqlConnection(form.ConnettiDB(DataSource, "CONTA", "sa", "pw")))
            {
                conn.Open();
                // With false the method counts rows (three in OpzioniGestionali); with true it
                // counts columns (Colore and Taglia in OpzioniPRD).
                Assert.Equal(3, form.NumeroRecordTabella("OpzioniGestionali", conn, false));
                Assert.Equal(2, form.NumeroRecordTabella("OpzioniPRD", conn, true));
            }
        }
    
        [Fact]
        public void CaricamentoRaccoltaOpzioni_InviaAlBackOfficeLeOpzioniDiOgniCatalogo()
        {
            CreaCatalogo("CLIENTE1", Catalogo);
            CreaCatalogo("CLIENTE2", "CREATE TABLE OpzioniGestionali(ChiaveOpzione TEXT, Opzione TEXT); " +
                                     "INSERT INTO OpzioniGestionali VALUES ('D', '4'); " +
                                     "CREATE TABLE OpzioniPRD(Peso TEXT); INSERT INTO OpzioniPRD VALUES ('7');");
            Properties.Settings.Default["UrlWSBackOffice"] = "http://127.0.0.1:" +
                Environment.GetEnvironmentVariable("BACKOFFICE_PORT") + "/RecuperaOpzioniClienti";
            // Files already present are excluded, so Assert.Single requires exactly one new POST
            // that holds every catalog.
            var prima = Directory.GetFiles(Ricevuti);

            // NESSUNO has no .db file, so its login is refused. The expected list still holds
            // CLIENTE2, so a failing catalog must not stop the ones after it.
            new CaricamentoRaccoltaOpzioni("2.5|x:" + DataSource + ":x:sa:pw|CLIENTE1;NESSUNO;CLIENTE2");

            var ricevuto = Assert.Single(Directory.GetFiles(Ricevuti).Except(prima));
            var opzioni = JsonConvert.DeserializeObject<List<TabellaOpzione>>(File.ReadAllText(ricevuto))
                .Select(o => string.Join("|", o.Versione, o.Catalogo, o.NomeTabella, o.ChiaveOpzione, o.Opzione));
            // Order is checked: catalogs come in parameter order, and each entry carries version
            // 2.5 from the first part.
            Assert.Equal(new[]
            {
                "2.5|CLIENTE1|OpzioniGestionali|A|1", "2.5|CLIENTE1|OpzioniGestionali|B|2",
                "2.5|CLIENTE1|OpzioniGestionali|C|3", "2.5|CLIENTE1|OpzioniPRD|Colore|rosso",
                "2.5|CLIENTE1|OpzioniPRD|Taglia|42", "2.5|CLIENTE2|OpzioniGestionali|D|4", "2.5|CLIENTE2|OpzioniPRD|Peso|7"
            }, opzioni);
        }

        [Fact]
        public void RaccogliOpzioniTabelle_BackOfficeIrraggiungibile_RestituisceFalse()
        {
            CreaCatalogo("CLIENTE3", Catalogo);
            // Nothing is expected to listen on port 1, so the POST fails and the method must
            // return false rather than throw.
            Properties.Settings.Default["UrlWSBackOffice"] = "http://127.0.0.1:1/RecuperaOpzioniClienti";
            var form = new CaricamentoRaccoltaOpzioni("");

            Assert.False(form.RaccogliOpzioniTabelle("2.5|x:" + DataSource + ":x:sa:pw|CLIENTE3"));
        }
    }
}
