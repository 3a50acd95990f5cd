' Keeps a registry table, AS_TABLAS, that holds one row per table name with a version number, a
' version date and insert/modify timestamps. Every member is shared and runs on the connection of
' the transaction passed in, so its work commits or rolls back with the caller's other statements.
' CREATE must run before any other member. INICIALIZA then seeds the fixed list of table names
' with the base version constants from oVERSION. Later, SELECT_VERSION and EXISTE read a row, and
' UPDATE or DELETE change it.
Imports System.Data.SqlClient

Public Class oAS_TABLAS


#Region "CREATEDB"

    Public Shared Sub CREATE(trs As SqlTransaction)

        ' TABLA is the primary key, so inserting the same name twice raises a key violation.
        ' F_MODI stays NULL until UPDATE first touches the row.
        Dim sql As String = "CREATE TABLE AS_TABLAS " _
               & "(TABLA NVARCHAR(128), " _
               & "VERSION INT, " _
               & "F_VERSION DATETIME, " _
               & "F_ALTA DATETIME, " _
               & "F_MODI DATETIME, " _
               & "CONSTRAINT PK_AS_TABLAS PRIMARY KEY (TABLA))"

        Using cmd As New SqlCommand(sql, trs.Connection, trs)

            cmd.ExecuteNonQuery()

        End Using

    End Sub


#End Region


#Region "SELECT"

    ''' <summary>
    ''' The version comes back through ExecuteScalar. When no row matches, that returns Nothing,
    ''' which converts to 0. A matching row whose VERSION is NULL yields DBNull, which cannot
    ''' convert to Integer and raises an error.
    ''' </summary>
    Public Shared Function SELECT_VERSION(trs As SqlTransaction, tabla As String) As Integer

        Using cmd As New SqlCommand("SELECT VERSION FROM AS_TABLAS WHERE TABLA = @TABLA", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@TABLA", tabla)

            Return cmd.ExecuteScalar

        End Using

    End Function


#End Region


#Region "CRUD"

    ''' <summary>
    ''' F_ALTA is stamped with the local clock at the moment of the call rather than taken from the
    ''' caller. F_MODI is left out, so it starts as NULL.
    ''' </summary>
    Public Shared Sub INSERT(trs As SqlTransaction, tabla As String, numero_version As Integer, fecha_version As Date)

        Using cmd As New SqlCommand("INSERT INTO AS_TABLAS " _
                           & "(TABLA, " _
                           & "VERSION, " _
                           & "F_VERSION, " _
                           & "F_ALTA) " _
                           & "VALUES " _
                           & "(@TABLA, " _
                           & "@VERSION, " _
                           & "@F_VERSION, " _
                           & "@F_ALTA)", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@TABLA", tabla)
            cmd.Parameters.AddWithValue("@VERSION", numero_version)
            cmd.Parameters.AddWithValue("@F_VERSION", fecha_version)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    Public Shared Sub DELETE(trs As SqlTransaction, tabla As String)

        Using cmd As New SqlCommand("DELETE AS_TABLAS WHERE TABLA = @TABLA", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@TABLA", tabla)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Overwrites the version and date and stamps F_MODI with the local clock. If no row has this
    ''' TABLA, nothing changes and no error is raised, so callers must insert the row first.
    ''' </summary>
    Public Shared Sub UPDATE(trs As SqlTransaction, tabla As String, numero_version As Integer, fecha_version As Date)

        Using cmd As New SqlCommand("UPDATE AS_TABLAS SET " _
                          & "VERSION = @VERSION, " _
                          & "F_VERSION = @F_VERSION, " _
                          & "F_MODI = @F_MODI " _
                          & "WHERE TABLA = @TABLA", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@TABLA", tabla)
            cmd.Parameters.AddWithValue("@VERSION", numero_version)
            cmd.Parameters.AddWithValue("@F_VERSION", fecha_version)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Because TABLA is the primary key, the count can only be 0 or 1.
    ''' </summary>
    Public Shared Function EXISTE(trs As SqlTransaction, tabla As String) As Boolean

        Using cmd As New SqlCommand("SELECT COUNT(*) FROM AS_TABLAS WHERE TABLA = @TABLA", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@TABLA", tabla)

            If CInt(cmd.ExecuteScalar) > 0 Then

                Return True

            Else

                Return False

            End If

        End Using

    End Function

#End Region


#Region "INICIALIZA"

    ''' <summary>
    ''' All fourteen inserts share the caller's transaction, so if one fails, the caller's rollback
    ''' discards the rest. Running this against a table that already holds any of these names fails
    ''' on the primary key.
    ''' </summary>
    Public Shared Sub INICIALIZA(trs As SqlTransaction)

        INSERT(trs, "COMPROBANTES", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "PARAMETROS", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "SEGURIDAD_GRUPOS", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "SEGURIDAD_MODULOS", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "SEGURIDAD_PERMISOS", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "SEGURIDAD_USUARIOS", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "SEGURIDAD_USUARIOS_GRUPOS", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "TABLA_PERSONAS", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "TABLA_RUBROS", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "TIPOS_DOCUMENTACION", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "TIPOS_DOCUMENTO", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "TIPOS_SEXO", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "VERSION", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)
        INSERT(trs, "VERSION_HISTORIAL", oVERSION.CONST_VERSION_BASE, oVERSION.CONST_FECHA_VERSION_BASE)

    End Sub

#End Region

End Class
