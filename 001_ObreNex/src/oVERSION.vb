''' <summary>
''' Base schema version that INICIALIZA stamps on every table.
''' </summary>
Public Class oVERSION

    Public Const CONST_VERSION_BASE As Integer = 1
    Public Const CONST_FECHA_VERSION_BASE As Date = #1/1/2013#

End Class
