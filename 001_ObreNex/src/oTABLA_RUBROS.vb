Imports System.Data.SqlClient

''' <summary>
''' Rubros, the codes that vouchers carry in CODIGO_RUBRO.
''' </summary>
Public Class oTABLA_RUBROS

#Region "CREATEDB"

    ''' <summary>
    ''' Runs on the caller's transaction, so the table exists only once the caller commits; an
    ''' earlier rollback leaves no table behind.
    ''' </summary>
    Public Shared Sub CREATE(trs As SqlTransaction)

        ' Vouchers can hold a code with no row here; the listing then returns them with a NULL
        ' rubro description.
        Dim sql As String = "CREATE TABLE TABLA_RUBROS " _
                           & "(CODIGO SMALLINT NOT NULL, " _
                           & "DESCRIPCION NVARCHAR(128), " _
                           & "CONSTRAINT PK_TABLA_RUBROS PRIMARY KEY (CODIGO))"

        Using cmd As New SqlCommand(sql, trs.Connection, trs)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

#End Region

End Class
