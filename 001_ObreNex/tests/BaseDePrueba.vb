Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test gets the SQL Server stand-in on a free loopback port with a new database file,
''' CADENA_CONEXION_SQLSERVER pointing at it, and every table created.
''' </summary>
Public MustInherit Class BaseDePrueba
    Implements IDisposable

    Private ReadOnly servidor As Process
    Private ReadOnly archivo As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".db")

    Protected Sub New()

        Dim escucha As New TcpListener(IPAddress.Loopback, 0)
        escucha.Start()
        Dim puerto = CType(escucha.LocalEndpoint, IPEndPoint).Port
        escucha.Stop()

        Dim carpeta = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(carpeta, "stubs"))
            carpeta = Path.GetDirectoryName(carpeta.TrimEnd(Path.DirectorySeparatorChar))
        Loop

        servidor = Process.Start(New ProcessStartInfo("dotnet", """" & Path.Combine(carpeta, "stubs", "SqlServer", "bin", "SqlServer.dll") & """ " & puerto & " """ & archivo & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The stand-in writes its first line once it listens.
        servidor.StandardOutput.ReadLine()
        USUARIO = "prueba"
        Environment.SetEnvironmentVariable("CADENA_CONEXION_SQLSERVER", "Data Source=127.0.0.1," & puerto & ";User ID=prueba;Password=prueba")

        EnTransaccion(Sub(trs)
                          oAS_TABLAS.CREATE(trs)
                          oPARAMETROS.CREATE(trs)
                          oTABLA_PERSONAS.CREATE(trs)
                          oCOMPROBANTES.CREATE(trs)
                          oTABLA_RUBROS.CREATE(trs)
                      End Sub)

    End Sub

    ''' <summary>
    ''' Runs the calls in one transaction and commits it; an exception rolls it back.
    ''' </summary>
    Protected Shared Sub EnTransaccion(calls As Action(Of SqlTransaction))

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))
            cn.Open()
            Using trs = cn.BeginTransaction()
                calls(trs)
                trs.Commit()
            End Using
        End Using

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose

        servidor.Kill()
        servidor.WaitForExit()
        SqlConnection.ClearAllPools()
        For Each sufijo In {"", "-wal", "-shm"}
            File.Delete(archivo & sufijo)
        Next

    End Sub

End Class
