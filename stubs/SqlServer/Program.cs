// Sostituto di SQL Server per le prove, non SQL Server: su 127.0.0.1:PORTA parla il poco di TDS 7.4
// che usa il client SqlClient di Mono (PRELOGIN senza cifratura, LOGIN7, SQL batch, RPC sp_executesql).
// Ogni catalogo e' il file SQLite CARTELLA/CATALOGO.db; le istruzioni vanno a SQLite cosi' come arrivano.
// Avvio: dotnet run --project stubs/SqlServer -- PORTA CARTELLA
using System.Net;
using System.Net.Sockets;
using System.Text;
using Microsoft.Data.Sqlite;

var ascolto = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
ascolto.Start();
while (true)
{
    var client = await ascolto.AcceptTcpClientAsync();
    _ = Task.Run(() => new Sessione(client.GetStream(), args[1]).Esegui());
}

class Sessione(NetworkStream rete, string cartella)
{
    // information_schema.columns si rifa', prima di ogni istruzione, dalle tabelle del file.
    const string CreaInformationSchema = "ATTACH ':memory:' AS information_schema; " +
        "CREATE TABLE information_schema.columns(table_name, column_name, ordinal_position, data_type)";
    /// <summary>
    /// The rebuilt table has only table_name, column_name, ordinal_position and data_type, holding
    /// SQLite's declared types such as TEXT. SQL Server's INFORMATION_SCHEMA.COLUMNS has many more
    /// columns and uses SQL Server type names.
    /// </summary>
    const string AggiornaInformationSchema = "DELETE FROM information_schema.columns; " +
        "INSERT INTO information_schema.columns SELECT m.name, p.name, p.cid + 1, p.type " +
        "FROM sqlite_master m JOIN pragma_table_info(m.name) p WHERE m.type = 'table'";

    SqliteConnection? db;

    public void Esegui()
    {
        using (rete)
        try
        {
            while (LeggiMessaggio() is var (tipo, dati))
            {
                var risposta = new Risposta();
                var lettore = new BinaryReader(new MemoryStream(dati));
                switch (tipo)
                {
                    case 0x12: risposta.Prelogin(); break;
                    case 0x10: Login(dati, risposta); break;
                    case 0x01:
                        SaltaIntestazioni(lettore);
                        EseguiIstruzione(Encoding.Unicode.GetString(dati, (int) lettore.BaseStream.Position,
                            dati.Length - (int) lettore.BaseStream.Position), [], risposta, false);
                        break;
                    case 0x03: Rpc(lettore, risposta); break;
                }
                Invia(risposta.Dati());
            }
        }
        finally
        {
            db?.Dispose();
        }
    }

    /// <summary>
    /// User name and password are never read, so any login to an existing catalog succeeds, unlike
    /// SQL Server, which authenticates them.
    /// </summary>
    void Login(byte[] dati, Risposta risposta)
    {
        // Nel LOGIN7 lo scostamento e la lunghezza (in caratteri) del database stanno ai byte 68 e 70.
        var catalogo = Encoding.Unicode.GetString(dati, BitConverter.ToUInt16(dati, 68), BitConverter.ToUInt16(dati, 70) * 2);
        var file = Path.Combine(cartella, catalogo + ".db");
        if (!File.Exists(file))
        {
            risposta.Errore(4060, 11, $"Cannot open database \"{catalogo}\" requested by the login. The login failed.");
            risposta.Done(0xFD, 0x02, 0);
            return;
        }
        db = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = file, Mode = SqliteOpenMode.ReadWrite, Pooling = false }.ToString());
        db.Open();
        using (var comando = new SqliteCommand(CreaInformationSchema, db)) comando.ExecuteNonQuery();
        risposta.LoginAck();
        risposta.Done(0xFD, 0, 0);
    }

    void Rpc(BinaryReader lettore, Risposta risposta)
    {
        SaltaIntestazioni(lettore);
        var lunghezzaNome = lettore.ReadUInt16();
        // The procedure name or id is skipped, so every RPC runs as sp_executesql, whereas SQL
        // Server calls the named procedure.
        lettore.ReadBytes(lunghezzaNome == 0xFFFF ? 2 : lunghezzaNome * 2);
        lettore.ReadUInt16();
        // sp_executesql: l'istruzione, la dichiarazione dei parametri, poi i loro valori.
        var parametri = new List<(string, string?)>();
        while (lettore.BaseStream.Position < lettore.BaseStream.Length)
        {
            var nome = Encoding.Unicode.GetString(lettore.ReadBytes(lettore.ReadByte() * 2));
            lettore.ReadByte();
            parametri.Add((nome, LeggiNVarchar(lettore)));
        }
        EseguiIstruzione(parametri[0].Item2!, parametri.Skip(2), risposta, true);
        risposta.ReturnStatus(0);
        risposta.Done(0xFE, 0, 0);
    }

    void EseguiIstruzione(string sql, IEnumerable<(string, string?)> parametri, Risposta risposta, bool rpc)
    {
        var fine = (byte) (rpc ? 0xFF : 0xFD);
        try
        {
            using (var aggiorna = new SqliteCommand(AggiornaInformationSchema, db)) aggiorna.ExecuteNonQuery();
            using var comando = new SqliteCommand(sql, db);
            foreach (var (nome, valore) in parametri) comando.Parameters.AddWithValue(nome, (object?) valore ?? DBNull.Value);
            using var righe = comando.ExecuteReader();
            long conta = 0;
            if (righe.FieldCount > 0)
            {
                risposta.ColMetadata(Enumerable.Range(0, righe.FieldCount).Select(righe.GetName));
                while (righe.Read())
                {
                    risposta.Row(Enumerable.Range(0, righe.FieldCount).Select(i => righe.IsDBNull(i) ? null : righe.GetString(i)));
                    conta++;
                }
            }
            else
            {
                conta = righe.RecordsAffected;
            }
            risposta.Done(fine, 0x10, conta);
        }
        catch (SqliteException e)
        {
            // Every SQLite failure comes back as error 50000, severity 16, with SQLite's message,
            // not a specific SQL Server error number.
            risposta.Errore(50000, 16, e.Message);
            risposta.Done(fine, 0x02, 0);
        }
    }

    static void SaltaIntestazioni(BinaryReader lettore) => lettore.BaseStream.Position = lettore.ReadUInt32();

    static string? LeggiNVarchar(BinaryReader lettore)
    {
        var tipo = lettore.ReadByte();
        // Only NVARCHAR parameters are read. Any other type throws and closes the session, while
        // SQL Server accepts all parameter types.
        if (tipo != 0xE7) throw new NotSupportedException($"tipo di parametro 0x{tipo:X2}");
        var massimo = lettore.ReadUInt16();
        lettore.ReadBytes(5);
        if (massimo != 0xFFFF)
        {
            var lunghezza = lettore.ReadUInt16();
            return lunghezza == 0xFFFF ? null : Encoding.Unicode.GetString(lettore.ReadBytes(lunghezza));
        }
        if (lettore.ReadUInt64() == ulong.MaxValue) return null;
        var testo = new MemoryStream();
        for (uint pezzo; (pezzo = lettore.ReadUInt32()) > 0;) testo.Write(lettore.ReadBytes((int) pezzo));
        return Encoding.Unicode.GetString(testo.ToArray());
    }

    (byte, byte[])? LeggiMessaggio()
    {
        var dati = new MemoryStream();
        var intestazione = new byte[8];
        do
        {
            if (rete.ReadAtLeast(intestazione, 8, false) < 8) return null;
            var corpo = new byte[(intestazione[2] << 8 | intestazione[3]) - 8];
            rete.ReadExactly(corpo);
            dati.Write(corpo);
        } while ((intestazione[1] & 0x01) == 0);
        return (intestazione[0], dati.ToArray());
    }

    // Pacchetti di risposta (tipo 0x04) di 4096 byte al piu'; l'ultimo ha lo stato EOM.
    void Invia(byte[] dati)
    {
        var posizione = 0;
        byte numero = 1;
        do
        {
            var n = Math.Min(4088, dati.Length - posizione);
            var ultimo = posizione + n == dati.Length;
            rete.Write([0x04, (byte) (ultimo ? 1 : 0), (byte) ((n + 8) >> 8), (byte) (n + 8), 0, 0, numero++, 0]);
            rete.Write(dati, posizione, n);
            posizione += n;
        } while (posizione < dati.Length);
    }
}

// I token TDS di una risposta; le colonne sono tutte NVARCHAR(MAX).
class Risposta
{
    static readonly byte[] Collazione = [0x09, 0x04, 0xD0, 0x00, 0x34];
    readonly MemoryStream dati = new();
    readonly BinaryWriter scrittore;

    public Risposta() => scrittore = new BinaryWriter(dati);

    public byte[] Dati() => dati.ToArray();

    // VERSION 16.0 e ENCRYPTION "non supportata": la sessione resta in chiaro.
    public void Prelogin() => scrittore.Write([0x00, 0, 11, 0, 6, 0x01, 0, 17, 0, 1, 0xFF, 16, 0, 0, 0, 0, 0, 0x02]);

    // La collazione predefinita (ENVCHANGE 7) serve al client per scrivere i parametri NVARCHAR.
    public void LoginAck()
    {
        ConLunghezza(0xE3, () =>
        {
            scrittore.Write([0x07, 5]);
            scrittore.Write(Collazione);
            scrittore.Write((byte) 0);
        });
        ConLunghezza(0xAD, () =>
        {
            scrittore.Write([0x01, 0x74, 0x00, 0x00, 0x04]);
            BVarchar("SqlServer stand-in");
            scrittore.Write([16, 0, 0, 0]);
        });
    }

    public void Errore(int numero, byte classe, string messaggio) => ConLunghezza(0xAA, () =>
    {
        scrittore.Write(numero);
        scrittore.Write((byte) 1);
        scrittore.Write(classe);
        scrittore.Write((ushort) messaggio.Length);
        scrittore.Write(Encoding.Unicode.GetBytes(messaggio));
        BVarchar("");
        BVarchar("");
        scrittore.Write(1);
    });

    public void ColMetadata(IEnumerable<string> nomi)
    {
        var elenco = nomi.ToList();
        scrittore.Write((byte) 0x81);
        scrittore.Write((ushort) elenco.Count);
        foreach (var nome in elenco)
        {
            scrittore.Write(0);
            scrittore.Write((ushort) 0x0001);
            scrittore.Write((byte) 0xE7);
            scrittore.Write((ushort) 0xFFFF);
            scrittore.Write(Collazione);
            BVarchar(nome);
        }
    }

    public void Row(IEnumerable<string?> valori)
    {
        scrittore.Write((byte) 0xD1);
        foreach (var valore in valori)
        {
            if (valore == null)
            {
                scrittore.Write(ulong.MaxValue);
                continue;
            }
            var byteValore = Encoding.Unicode.GetBytes(valore);
            scrittore.Write((ulong) byteValore.Length);
            if (byteValore.Length > 0)
            {
                scrittore.Write(byteValore.Length);
                scrittore.Write(byteValore);
            }
            scrittore.Write(0);
        }
    }

    public void ReturnStatus(int valore)
    {
        scrittore.Write((byte) 0x79);
        scrittore.Write(valore);
    }

    public void Done(byte token, ushort stato, long righe)
    {
        scrittore.Write(token);
        scrittore.Write(stato);
        scrittore.Write((ushort) 0);
        scrittore.Write(righe);
    }

    void BVarchar(string testo)
    {
        scrittore.Write((byte) testo.Length);
        scrittore.Write(Encoding.Unicode.GetBytes(testo));
    }

    void ConLunghezza(byte token, Action corpo)
    {
        scrittore.Write(token);
        var inizio = dati.Position;
        scrittore.Write((ushort) 0);
        corpo();
        var fine = dati.Position;
        dati.Position = inizio;
        scrittore.Write((ushort) (fine - inizio - 2));
        dati.Position = fine;
    }
}
