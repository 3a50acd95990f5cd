' Keeps municipal settings in PARAMETROS, a table of three name columns meant to hold a single
' row. INSERT and UPDATE write only NOMBRE_MUNICIPIO, on the caller's transaction. EXISTE and the
' three SELECT functions each open their own connection. Each SELECT function reads one column and
' returns an empty string when there is no row or the value is NULL. EXISTE lets a caller decide
' between INSERT and UPDATE.
Imports System.Data.SqlClient

Public Class oPARAMETROS

#Region "CREATEDB"

    Public Shared Sub CREATE(trs As SqlTransaction)

        ' The table has no key, so nothing at the schema level stops several rows from existing.
        Dim sql As String = "CREATE TABLE PARAMETROS " & _
                           "(NOMBRE_MUNICIPIO NVARCHAR(30), " & _
                           "NOMBRE_LOCALIDAD NVARCHAR(50), " & _
                           "NOMBRE_INTENDENTE NVARCHAR(50))"

        Using cmd As New SqlCommand(sql, trs.Connection, trs)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

#End Region

#Region "CRUD"

    ''' <summary>
    ''' Only NOMBRE_MUNICIPIO is set; NOMBRE_LOCALIDAD and NOMBRE_INTENDENTE start as NULL.
    ''' </summary>
    Public Shared Sub INSERT(trs As SqlTransaction, nombre As String)

        Dim sql As String = "INSERT INTO PARAMETROS " & _
                           "(NOMBRE_MUNICIPIO) VALUES " & _
                           "(@NOMBRE_MUNICIPIO)"

        Using cmd As New SqlCommand(sql, trs.Connection, trs)

            cmd.Parameters.AddWithValue("@NOMBRE_MUNICIPIO", nombre)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Without a WHERE clause, this rewrites NOMBRE_MUNICIPIO in every row. On an empty table it
    ''' changes nothing and raises no error, so INSERT is needed first.
    ''' </summary>
    Public Shared Sub UPDATE(trs As SqlTransaction, nombre As String)

        Dim sql As String = "UPDATE PARAMETROS SET " & _
                           "NOMBRE_MUNICIPIO = @NOMBRE_MUNICIPIO"

        Using cmd As New SqlCommand(sql, trs.Connection, trs)

            cmd.Parameters.AddWithValue("@NOMBRE_MUNICIPIO", nombre)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    Public Shared Function EXISTE() As Boolean
        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT COUNT(*) FROM PARAMETROS", cn)

                ' COUNT(*) comes back as an Integer boxed in an Object, and CLng unboxes it for
                ' the comparison.
                If CLng(cmd.ExecuteScalar) > 0 Then

                    EXISTE = True

                Else

                    EXISTE = False

                End If

            End Using

        End Using
    End Function

    ''' <summary>
    ''' Reads the first row the server returns. With no ORDER BY, which row that is becomes
    ''' undefined if the table ever holds more than one.
    ''' </summary>
    Public Shared Function SELECT_NOMBRE_MUNICIPIO() As String

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT NOMBRE_MUNICIPIO FROM PARAMETROS", cn)

                Dim reader = cmd.ExecuteReader

                If reader.Read Then

                    If reader(0) IsNot DBNull.Value Then

                        SELECT_NOMBRE_MUNICIPIO = reader(0).ToString

                    Else

                        SELECT_NOMBRE_MUNICIPIO = ""
                    End If

                Else

                    SELECT_NOMBRE_MUNICIPIO = ""

                End If


                reader.Close()

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Works the same way as SELECT_NOMBRE_MUNICIPIO, but for NOMBRE_LOCALIDAD. No method here
    ''' writes this column, so it reads back empty unless it is set elsewhere.
    ''' </summary>
    Public Shared Function SELECT_NOMBRE_LOCALIDAD() As String

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT NOMBRE_LOCALIDAD FROM PARAMETROS", cn)

                Dim reader = cmd.ExecuteReader

                If reader.Read Then

                    If reader(0) IsNot DBNull.Value Then

                        SELECT_NOMBRE_LOCALIDAD = reader(0).ToString

                    Else

                        SELECT_NOMBRE_LOCALIDAD = ""
                    End If

                Else

                    SELECT_NOMBRE_LOCALIDAD = ""

                End If


                reader.Close()

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Works the same way as SELECT_NOMBRE_MUNICIPIO, but for NOMBRE_INTENDENTE. It also falls back
    ''' to an empty string when there is no row or the value is NULL.
    ''' </summary>
    Public Shared Function SELECT_NOMBRE_INTENDENTE() As String

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT NOMBRE_INTENDENTE FROM PARAMETROS", cn)

                Dim reader = cmd.ExecuteReader

                If reader.Read Then

                    If reader(0) IsNot DBNull.Value Then

                        SELECT_NOMBRE_INTENDENTE = reader(0).ToString

                    Else

                        SELECT_NOMBRE_INTENDENTE = ""
                    End If

                Else

                    SELECT_NOMBRE_INTENDENTE = ""

                End If


                reader.Close()

            End Using

        End Using

    End Function

#End Region


End Class
