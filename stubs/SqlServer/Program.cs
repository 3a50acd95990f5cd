// Stand-in for SQL Server, which these machines lack. It speaks the part of TDS 7.4 that the
// framework's SqlClient uses (log in, SQL batch, sp_executesql, begin/commit/rollback, result
// sets, errors) on 127.0.0.1 and hands the SQL to SQLite, in the database file it is given.
// Usage: dotnet SqlServer.dll PORT DATABASE_FILE
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;

var cadena = new SqliteConnectionStringBuilder { DataSource = args[1] }.ToString();
using (var cn = new SqliteConnection(cadena))
{
    cn.Open();
    using var wal = cn.CreateCommand();
    wal.CommandText = "PRAGMA journal_mode=WAL";
    wal.ExecuteNonQuery();
}
// Listens only on the loopback address, while SQL Server can listen on every interface of the
// machine.
var escucha = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
escucha.Start();
Console.WriteLine("SQL Server stand-in on 127.0.0.1:" + args[0] + ", database " + args[1]);
while (true)
{
    var cliente = escucha.AcceptTcpClient();
    new Thread(() => new Sesion(cliente, cadena).Atender()) { IsBackground = true }.Start();
}

enum Tipo { Int1, Int2, Int4, Int8, Real, Fecha, SoloFecha, Texto }

class Sesion(TcpClient cliente, string cadena)
{
    static readonly DateTime Base = new(1900, 1, 1);
    static long descriptores;

    readonly NetworkStream red = cliente.GetStream();
    readonly SqliteConnection db = new(cadena);
    SqliteTransaction trs;
    byte[] descriptor = new byte[8];

    public void Atender()
    {
        using (cliente)
        using (db)
        {
            try
            {
                db.Open();
                while (Leer(out var tipo, out var reiniciar) is { } pedido)
                {
                    // A reset-connection request only rolls back the open transaction here, while
                    // SQL Server also resets the rest of the session's state.
                    if (reiniciar && trs != null) { trs.Rollback(); trs = null; }
                    Enviar(tipo switch
                    {
                        0x12 => Prelogin(),
                        0x10 => LoginAck(),
                        0x01 => Lote(pedido),
                        0x03 => Rpc(pedido),
                        0x0E => Transaccion(pedido),
                        _ => Done(0xFD, 0x20, 0),
                    });
                }
            }
            catch (IOException) { }
        }
    }

    // One message, gathered from its packets; null when the client has gone.
    byte[] Leer(out byte tipo, out bool reiniciar)
    {
        var mensaje = new MemoryStream();
        var cabecera = new byte[8];
        tipo = 0;
        reiniciar = false;
        while (true)
        {
            if (!LeerTodo(cabecera)) return null;
            tipo = cabecera[0];
            reiniciar |= (cabecera[1] & 0x08) != 0;
            var datos = new byte[(cabecera[2] << 8 | cabecera[3]) - 8];
            if (!LeerTodo(datos)) return null;
            mensaje.Write(datos);
            if ((cabecera[1] & 0x01) != 0) return mensaje.ToArray();
        }
    }

    bool LeerTodo(byte[] destino)
    {
        for (int leidos = 0, n; leidos < destino.Length; leidos += n)
            if ((n = red.Read(destino, leidos, destino.Length - leidos)) == 0) return false;
        return true;
    }

    void Enviar(byte[] respuesta)
    {
        byte paquete = 1;
        for (int desde = 0; desde < respuesta.Length || desde == 0; desde += 4088)
        {
            int largo = Math.Min(4088, respuesta.Length - desde);
            bool ultimo = desde + largo >= respuesta.Length;
            red.Write([0x04, (byte)(ultimo ? 1 : 0), (byte)((largo + 8) >> 8), (byte)(largo + 8), 0, 0, paquete++, 0]);
            red.Write(respuesta, desde, largo);
            if (ultimo) break;
        }
    }

    /// <summary>
    /// The prelogin answer is fixed and ignores the options the client sent, unlike SQL Server,
    /// which answers according to them.
    /// </summary>
    static byte[] Prelogin() =>
        [0x00, 0, 21, 0, 6, 0x01, 0, 27, 0, 1, 0x02, 0, 28, 0, 1, 0x04, 0, 29, 0, 1, 0xFF,
         16, 0, 0, 0, 0, 0, 0x02, 0, 0];

    /// <summary>
    /// Any login is acknowledged without looking at the user name or password, while SQL Server
    /// checks them and refuses a bad login with an error.
    /// </summary>
    static byte[] LoginAck()
    {
        var w = new BinaryWriter(new MemoryStream());
        var programa = Encoding.Unicode.GetBytes("SQL Server");
        w.Write((byte)0xAD);
        w.Write((ushort)(1 + 4 + 1 + programa.Length + 4));
        w.Write([1, 0x74, 0, 0, 4, (byte)(programa.Length / 2)]);
        w.Write(programa);
        w.Write([16, 0, 0, 0]);
        // The default collation, which SqlClient needs before it sends a text parameter.
        w.Write([0xE3, 8, 0, 7, 5, 0x09, 0x04, 0xD0, 0x00, 0x34, 0]);
        w.Write(Done(0xFD, 0, 0));
        return ((MemoryStream)w.BaseStream).ToArray();
    }

    static byte[] Done(byte token, ushort estado, long filas)
    {
        var w = new BinaryWriter(new MemoryStream());
        w.Write(token);
        w.Write(estado);
        w.Write((ushort)0);
        w.Write(filas);
        return ((MemoryStream)w.BaseStream).ToArray();
    }

    static BinaryReader SinCabeceras(byte[] pedido)
    {
        var r = new BinaryReader(new MemoryStream(pedido));
        r.BaseStream.Position = r.ReadUInt32();
        return r;
    }

    byte[] Lote(byte[] pedido)
    {
        var r = SinCabeceras(pedido);
        return Ejecutar(Encoding.Unicode.GetString(r.ReadBytes(pedido.Length)), [], false);
    }

    byte[] Rpc(byte[] pedido)
    {
        var r = SinCabeceras(pedido);
        int largoNombre = r.ReadUInt16();
        string procedimiento = largoNombre == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "")
                                                     : Encoding.Unicode.GetString(r.ReadBytes(largoNombre * 2));
        r.ReadUInt16();
        var valores = new List<(string Nombre, object Valor, bool Falta)>();
        try
        {
            while (r.BaseStream.Position < pedido.Length)
            {
                string nombre = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2));
                bool falta = (r.ReadByte() & 0x02) != 0;
                valores.Add((nombre, LeerValor(r), falta));
            }
        }
        catch (NotSupportedException ex) { return Error(ex.Message, true); }
        // Only sp_executesql runs here, and any other procedure name gets the not-found error,
        // where SQL Server would run a procedure that exists.
        if (!procedimiento.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || valores.Count < 1)
            return Error("Could not find stored procedure '" + procedimiento + "'.", true);
        var parametros = new List<SqliteParameter>();
        foreach (var (nombre, valor, falta) in valores.Skip(2))
        {
            if (falta)
                return Error("The parameterized query '(" + valores[1].Valor + ")" + valores[0].Valor +
                             "' expects the parameter '" + nombre + "', which was not supplied.", true);
            parametros.Add(new SqliteParameter(nombre, valor ?? DBNull.Value));
        }
        return Ejecutar((string)valores[0].Valor, parametros, true);
    }

    static object LeerValor(BinaryReader r)
    {
        byte tipo = r.ReadByte();
        switch (tipo)
        {
            case 0x26: // INTN
            case 0x6D: // FLTN
            case 0x6F: // DATETIMN
                r.ReadByte();
                int largo = r.ReadByte();
                if (largo == 0) return null;
                var b = r.ReadBytes(largo);
                if (tipo == 0x6D) return BitConverter.ToDouble(b);
                if (tipo == 0x6F) return Base.AddDays(BitConverter.ToInt32(b)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0));
                return largo switch { 1 => b[0], 2 => BitConverter.ToInt16(b), 4 => BitConverter.ToInt32(b), _ => BitConverter.ToInt64(b) };
            case 0xE7: // NVARCHAR
            case 0xEF: // NCHAR
                int maximo = r.ReadUInt16();
                r.ReadBytes(5);
                if (maximo != 0xFFFF)
                {
                    int bytes = r.ReadUInt16();
                    return bytes == 0xFFFF ? null : Encoding.Unicode.GetString(r.ReadBytes(bytes));
                }
                if (r.ReadUInt64() == ulong.MaxValue) return null;
                var texto = new MemoryStream();
                for (int trozo; (trozo = r.ReadInt32()) != 0;) texto.Write(r.ReadBytes(trozo));
                return Encoding.Unicode.GetString(texto.ToArray());
            default:
                // Parameter types other than those listed, such as bit or decimal, are refused
                // here, while SQL Server accepts them.
                throw new NotSupportedException("Parameter type 0x" + tipo.ToString("X2") + " is not supported.");
        }
    }

    byte[] Transaccion(byte[] pedido)
    {
        var r = SinCabeceras(pedido);
        var w = new BinaryWriter(new MemoryStream());
        ushort peticion = r.ReadUInt16();
        if (peticion == 5)
        {
            trs = db.BeginTransaction();
            descriptor = BitConverter.GetBytes(Interlocked.Increment(ref descriptores));
            w.Write([0xE3, 11, 0, 8, 8]);
            w.Write(descriptor);
            w.Write((byte)0);
        }
        else if (peticion == 7 || peticion == 8)
        {
            if (peticion == 7) trs?.Commit(); else trs?.Rollback();
            trs = null;
            w.Write([0xE3, 11, 0, (byte)(peticion == 7 ? 9 : 10), 0, 8]);
            w.Write(descriptor);
        }
        w.Write(Done(0xFD, 0, 0));
        return ((MemoryStream)w.BaseStream).ToArray();
    }

    // The T-SQL forms of this program's SQL that SQLite reads otherwise.
    static string Traducir(string sql)
    {
        // T-SQL allows DELETE without FROM and SQLite does not, so FROM is added. Only a DELETE at
        // the very start of the batch is changed.
        sql = Regex.Replace(sql, @"^\s*DELETE\s+(?!FROM\b)", "DELETE FROM ", RegexOptions.IgnoreCase);
        // T-SQL joins strings with + and SQLite with ||. Only a + next to a quoted literal is
        // rewritten, so a + between two text columns stays addition in SQLite.
        sql = Regex.Replace(sql, @"'\s*\+", "' ||");
        return Regex.Replace(sql, @"\+\s*'", "|| '");
    }

    byte[] Ejecutar(string sql, List<SqliteParameter> parametros, bool rpc)
    {
        var w = new BinaryWriter(new MemoryStream());
        try
        {
            using var cmd = db.CreateCommand();
            cmd.CommandText = Traducir(sql);
            cmd.Transaction = trs;
            cmd.Parameters.AddRange(parametros);
            using var lector = cmd.ExecuteReader();
            long filas = lector.RecordsAffected;
            if (lector.FieldCount > 0)
                filas = EscribirFilas(w, lector);
            if (!rpc)
                w.Write(Done(0xFD, 0x10, filas));
            else
            {
                w.Write(Done(0xFF, 0x11, filas));
                w.Write([0x79, 0, 0, 0, 0]);
                w.Write(Done(0xFE, 0, 0));
            }
            return ((MemoryStream)w.BaseStream).ToArray();
        }
        catch (Exception ex) when (ex is SqliteException or InvalidOperationException or FormatException)
        {
            return Error(ex.Message, rpc);
        }
    }

    static long EscribirFilas(BinaryWriter w, SqliteDataReader lector)
    {
        int n = lector.FieldCount;
        var tipos = new Tipo?[n];
        var filas = new List<object[]>();
        while (lector.Read())
        {
            var fila = new object[n];
            for (int i = 0; i < n; i++)
            {
                if (lector.IsDBNull(i)) continue;
                tipos[i] ??= TipoDe(lector.GetDataTypeName(i));
                fila[i] = tipos[i] is Tipo.Fecha or Tipo.SoloFecha ? lector.GetDateTime(i) : lector.GetValue(i);
            }
            filas.Add(fila);
        }

        w.Write((byte)0x81);
        w.Write((ushort)n);
        for (int i = 0; i < n; i++)
        {
            // A column with no value: its declared type, or BLOB (text here) for an expression.
            var tipo = tipos[i] ??= TipoDe(lector.GetDataTypeName(i));
            w.Write(0u);
            w.Write((ushort)1);
            switch (tipo)
            {
                case Tipo.Texto: w.Write([0xE7, 0x40, 0x1F, 0x09, 0x04, 0xD0, 0x00, 0x34]); break;
                case Tipo.Real: w.Write([0x6D, 8]); break;
                case Tipo.Fecha or Tipo.SoloFecha: w.Write([0x6F, 8]); break;
                default: w.Write([0x26, Tamano(tipo)]); break;
            }
            var nombre = lector.GetName(i);
            w.Write((byte)nombre.Length);
            w.Write(Encoding.Unicode.GetBytes(nombre));
        }

        foreach (var fila in filas)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < n; i++)
            {
                var tipo = tipos[i].Value;
                var valor = fila[i];
                if (tipo == Tipo.Texto)
                {
                    var bytes = valor == null ? null : Encoding.Unicode.GetBytes(Convert.ToString(valor, System.Globalization.CultureInfo.InvariantCulture));
                    w.Write((ushort)(bytes?.Length ?? 0xFFFF));
                    if (bytes != null) w.Write(bytes);
                }
                else if (valor == null) w.Write((byte)0);
                else if (tipo == Tipo.Real) { w.Write((byte)8); w.Write(Convert.ToDouble(valor)); }
                else if (tipo is Tipo.Fecha or Tipo.SoloFecha)
                {
                    var fecha = (DateTime)valor;
                    if (tipo == Tipo.SoloFecha) fecha = fecha.Date;
                    w.Write((byte)8);
                    w.Write((fecha.Date - Base).Days);
                    w.Write((uint)Math.Min(25919999, Math.Round(fecha.TimeOfDay.TotalMilliseconds * 0.3)));
                }
                else
                {
                    long entero = Convert.ToInt64(valor);
                    w.Write(Tamano(tipo));
                    w.Write(BitConverter.GetBytes(entero), 0, Tamano(tipo));
                }
            }
        }
        return filas.Count;
    }

    static byte Tamano(Tipo? tipo) => tipo switch { Tipo.Int1 => 1, Tipo.Int2 => 2, Tipo.Int8 => 8, _ => 4 };

    static Tipo TipoDe(string declarado)
    {
        declarado = declarado.ToUpperInvariant();
        if (declarado.Contains("DATETIME")) return Tipo.Fecha;
        if (declarado.StartsWith("DATE")) return Tipo.SoloFecha;
        if (declarado.Contains("TINYINT")) return Tipo.Int1;
        if (declarado.Contains("SMALLINT")) return Tipo.Int2;
        if (declarado.Contains("BIGINT")) return Tipo.Int8;
        if (declarado.Contains("INT")) return Tipo.Int4;
        if (declarado.Contains("REAL") || declarado.Contains("FLOA") || declarado.Contains("DOUB")) return Tipo.Real;
        return Tipo.Texto;
    }

    static byte[] Error(string mensaje, bool rpc)
    {
        var w = new BinaryWriter(new MemoryStream());
        var servidor = Encoding.Unicode.GetBytes("SQLSTANDIN");
        w.Write((byte)0xAA);
        w.Write((ushort)(4 + 1 + 1 + 2 + mensaje.Length * 2 + 1 + servidor.Length + 1 + 4));
        // Every error carries number 50000, severity 16 and state 1 whatever caused it, whereas
        // SQL Server gives each kind of error its own number and severity.
        w.Write(50000);
        w.Write([1, 16]);
        w.Write((ushort)mensaje.Length);
        w.Write(Encoding.Unicode.GetBytes(mensaje));
        w.Write((byte)(servidor.Length / 2));
        w.Write(servidor);
        w.Write((byte)0);
        w.Write(1);
        w.Write(Done(rpc ? (byte)0xFE : (byte)0xFD, 0x02, 0));
        return ((MemoryStream)w.BaseStream).ToArray();
    }
}
