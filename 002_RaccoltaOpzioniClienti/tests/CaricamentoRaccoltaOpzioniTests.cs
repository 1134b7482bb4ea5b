using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using Xunit;

namespace RaccoltaOpzioniClienti.Tests
{
    // Dal comando di test: il display Xvfb, il sostituto di SQL Server su SQL_PORT con i cataloghi in SQL_DATI.
    public class CaricamentoRaccoltaOpzioniTests
    {
        private static readonly string DataSource = "127.0.0.1," + Environment.GetEnvironmentVariable("SQL_PORT");

        private static void CreaCatalogo(string nome, string sql)
        {
            var file = Path.Combine(Environment.GetEnvironmentVariable("SQL_DATI"), nome + ".db");
            File.Delete(file);
            using (var sqlite3 = Process.Start(new ProcessStartInfo("sqlite3", "\"" + file + "\" \"" + sql + "\"") { UseShellExecute = false }))
            {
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
            CreaCatalogo("CONTA", "CREATE TABLE OpzioniGestionali(ChiaveOpzione TEXT, Opzione TEXT); " +
                                  "INSERT INTO OpzioniGestionali VALUES ('A', '1'), ('B', '2'), ('C', '3'); " +
                                  "CREATE TABLE OpzioniPRD(Colore TEXT, Taglia TEXT);");
            var form = new CaricamentoRaccoltaOpzioni("");

            using (var conn = new SqlConnection(form.ConnettiDB(DataSource, "CONTA", "sa", "pw")))
            {
                conn.Open();
                Assert.Equal(3, form.NumeroRecordTabella("OpzioniGestionali", conn, false));
                Assert.Equal(2, form.NumeroRecordTabella("OpzioniPRD", conn, true));
            }
        }
    }
}
