/*
 * One collected option: version, catalog, table name, key and value. The tests read the
 * back-office POST body back as a JSON list of these.
 */
namespace RaccoltaOpzioniClienti
{
    public class TabellaOpzione
    {
        public string Versione { get; set; }
        public string Catalogo { get; set; }
        public string NomeTabella { get; set; }
        public string ChiaveOpzione { get; set; }
        public string Opzione { get; set; }

        public void CompilaCampi(string versione, string catalogo, string nomeTabella, string chiaveOpzione,
            string opzione)
        {
            Versione = versione;
            Catalogo = catalogo;
            NomeTabella = nomeTabella;
            ChiaveOpzione = chiaveOpzione;
            Opzione = opzione;
        }
    }
}
