''' <summary>
''' Connection settings shared by the data classes.
''' </summary>
Public Module mCONEXION

    ''' <summary>
    ''' User name stamped into the USUARIO columns; the calling program sets it.
    ''' </summary>
    Public USUARIO As String

    ''' <summary>
    ''' The SQL Server connection string, taken from the environment variable
    ''' CADENA_CONEXION_SQLSERVER.
    ''' </summary>
    Public Function CADENA_CONEXION_SQLSERVER(numero As Integer) As String

        Return Environment.GetEnvironmentVariable("CADENA_CONEXION_SQLSERVER")

    End Function

End Module
