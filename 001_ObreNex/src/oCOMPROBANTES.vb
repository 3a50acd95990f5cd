' Stores records in the COMPROBANTES table, each tied to a person number and a category code.
' INSERT, UPDATE and DELETE run on the caller's transaction, and INSERT allocates the REGISTRO key
' itself and returns it. SELECT_COUNT and SELECT_MAX_NUMERO open their own connection from
' CADENA_CONEXION_SQLSERVER(Integer.MinValue), outside any caller transaction. The shared SQL
' string is a base query that adds the person's document number and the category description to
' each record. Writes also store the USUARIO value that is in scope when they run.
Imports System.Data.SqlClient

Public Class oCOMPROBANTES

    ''' <summary>
    ''' The LEFT JOINs keep a record even when its person or category has no match; the joined
    ''' columns then come back as NULL. The string ends after the last join, so a caller can append
    ''' a WHERE or ORDER BY clause. Because this is a public shared field rather than a constant,
    ''' assigning to it changes the query for every caller.
    ''' </summary>
    Public Shared SQL As String = "SELECT " & vbCrLf _
                                  & "                                  COMPROBANTES.*," & vbCrLf _
                                  & "                                  TABLA_PERSONAS.NUMERO_DOCUMENTO," & vbCrLf _
                                  & "                                  TABLA_RUBROS.DESCRIPCION AS DESCRIPCION_RUBRO" & vbCrLf _
                                  & "                                  FROM " & vbCrLf _
                                  & "                                  COMPROBANTES " & vbCrLf _
                                  & "                                  LEFT JOIN TABLA_PERSONAS ON TABLA_PERSONAS.NUMERO = COMPROBANTES.NUMERO_PERSONA" & vbCrLf _
                                  & "                                  LEFT JOIN TABLA_RUBROS ON TABLA_RUBROS.CODIGO = COMPROBANTES.CODIGO_RUBRO"

#Region "CREATEDB"
    Public Shared Sub CREATE(trs As SqlTransaction)

        ' REGISTRO is the only key. NUMERO has no unique constraint, and NUMERO_PERSONA and
        ' CODIGO_RUBRO carry no foreign keys, so the schema accepts duplicate numbers and
        ' references to missing rows.
        Dim sql As String = "CREATE TABLE COMPROBANTES (" & vbCrLf _
                           & "                           REGISTRO INT NOT NULL, " & vbCrLf _
                           & "                           NUMERO INT NOT NULL, " & vbCrLf _
                           & "                           FECHA DATETIME, " & vbCrLf _
                           & "                           NUMERO_PERSONA INT NOT NULL," & vbCrLf _
                           & "                           NOMBRE_PERSONA NVARCHAR(50), " & vbCrLf _
                           & "                           DESCRIPCION NVARCHAR(128)," & vbCrLf _
                           & "                           CODIGO_RUBRO SMALLINT, " & vbCrLf _
                           & "                           OBSERVACIONES NVARCHAR(255), " & vbCrLf _
                           & "                           F_ALTA DATETIME, " & vbCrLf _
                           & "                           F_MODI DATETIME, " & vbCrLf _
                           & "                           USUARIO NVARCHAR(30)," & vbCrLf _
                           & "                           CONSTRAINT PK_COMPROBANTES PRIMARY KEY (REGISTRO))"

        Using cmd As New SqlCommand(sql, trs.Connection, trs)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

#End Region

#Region "CRUD"

    ''' <summary>
    ''' Returns the REGISTRO it assigned so the caller can refer to the new row later in the same
    ''' transaction.
    ''' </summary>
    Public Shared Function INSERT(trs As SqlTransaction, numero As Integer, fecha As Date, numero_persona As Integer, nombre_persona As String, _
                                            descripcion As String, codigo_rubro As Short, observaciones As String) As Integer

        Dim registro As Integer

        ' The next key is MAX(REGISTRO) + 1, read on the caller's transaction so that rows
        ' inserted earlier in it are counted. For example, a maximum of 41 gives 42. On an empty
        ' table the aggregate returns one row holding NULL, which gives 1.
        Using cmd As New SqlCommand("SELECT MAX(REGISTRO) FROM COMPROBANTES", trs.Connection, trs)

            Dim reader = cmd.ExecuteReader

            If reader.Read Then

                If Not IsDBNull(reader(0)) Then

                    registro = CInt(reader(0)) + 1

                Else

                    registro = 1

                End If

            Else

                registro = 1

            End If

            ' The reader must be closed before the INSERT below, because the same connection
            ' cannot run another command while a reader is still open on it.
            reader.Close()

        End Using

        Using cmd As New SqlCommand("INSERT INTO COMPROBANTES (" & vbCrLf _
                                   & "                                   REGISTRO, " & vbCrLf _
                                   & "                                   NUMERO, " & vbCrLf _
                                   & "                                   FECHA, " & vbCrLf _
                                   & "                                   NUMERO_PERSONA, " & vbCrLf _
                                   & "                                   NOMBRE_PERSONA," & vbCrLf _
                                   & "                                   DESCRIPCION, " & vbCrLf _
                                   & "                                   CODIGO_RUBRO, " & vbCrLf _
                                   & "                                   OBSERVACIONES, " & vbCrLf _
                                   & "                                   F_ALTA, " & vbCrLf _
                                   & "                                   USUARIO) VALUES (" & vbCrLf _
                                   & "                                   @REGISTRO, " & vbCrLf _
                                   & "                                   @NUMERO, " & vbCrLf _
                                   & "                                   @FECHA, " & vbCrLf _
                                   & "                                   @NUMERO_PERSONA, " & vbCrLf _
                                   & "                                   @NOMBRE_PERSONA," & vbCrLf _
                                   & "                                   @DESCRIPCION, " & vbCrLf _
                                   & "                                   @CODIGO_RUBRO, " & vbCrLf _
                                   & "                                   @OBSERVACIONES, " & vbCrLf _
                                   & "                                   @F_ALTA, " & vbCrLf _
                                   & "                                   @USUARIO)", trs.Connection, trs)

            ' Parameters are matched by name, so the order they are added in need not follow the
            ' column list.
            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@NUMERO", numero)
            cmd.Parameters.AddWithValue("@NUMERO_PERSONA", numero_persona)
            cmd.Parameters.AddWithValue("@NOMBRE_PERSONA", nombre_persona)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@CODIGO_RUBRO", codigo_rubro)
            cmd.Parameters.AddWithValue("@OBSERVACIONES", observaciones)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)

            cmd.ExecuteNonQuery()

        End Using

        Return registro

    End Function

    ''' <summary>
    ''' Overwrites every editable column and stamps F_MODI and USUARIO, leaving F_ALTA untouched.
    ''' The row is selected by the registro number concatenated into the WHERE text. If no row
    ''' matches, nothing changes and no error is raised.
    ''' </summary>
    Public Shared Sub UPDATE(trs As SqlTransaction, registro As Integer, numero As Integer, fecha As Date, numero_persona As Integer, nombre_persona As String, _
                                            descripcion As String, codigo_rubro As Short, observaciones As String)

        Using cmd As New SqlCommand("UPDATE COMPROBANTES SET  " & vbCrLf _
                                   & "                                   NUMERO = @NUMERO," & vbCrLf _
                                   & "                                   FECHA = @FECHA,  " & vbCrLf _
                                   & "                                   NUMERO_PERSONA = @NUMERO_PERSONA,  " & vbCrLf _
                                   & "                                   NOMBRE_PERSONA = @NOMBRE_PERSONA, " & vbCrLf _
                                   & "                                   DESCRIPCION = @DESCRIPCION,  " & vbCrLf _
                                   & "                                   CODIGO_RUBRO = @CODIGO_RUBRO,  " & vbCrLf _
                                   & "                                   OBSERVACIONES = @OBSERVACIONES,  " & vbCrLf _
                                   & "                                   F_MODI = @F_MODI,  " & vbCrLf _
                                   & "                                   USUARIO = @USUARIO  " & vbCrLf _
                                   & "                                   WHERE  " & vbCrLf _
                                   & "                                   REGISTRO = " & registro, trs.Connection, trs)

            cmd.Parameters.AddWithValue("@REGISTRO", registro)
            cmd.Parameters.AddWithValue("@NUMERO", numero)
            cmd.Parameters.AddWithValue("@FECHA", fecha)
            cmd.Parameters.AddWithValue("@NUMERO_PERSONA", numero_persona)
            cmd.Parameters.AddWithValue("@NOMBRE_PERSONA", nombre_persona)
            cmd.Parameters.AddWithValue("@DESCRIPCION", descripcion)
            cmd.Parameters.AddWithValue("@CODIGO_RUBRO", codigo_rubro)
            cmd.Parameters.AddWithValue("@OBSERVACIONES", observaciones)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Deleting a REGISTRO that does not exist affects no rows and raises no error.
    ''' </summary>
    Public Shared Sub DELETE(trs As SqlTransaction, registro As Integer)

        Using cmd As New SqlCommand("DELETE COMPROBANTES WHERE REGISTRO = " & registro, trs.Connection, trs)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Uses its own connection, so it does not need a transaction. The key is unique, so the result
    ''' is 0 or 1.
    ''' </summary>
    Public Shared Function SELECT_COUNT(registro As Integer) As Integer

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT COUNT(*) FROM COMPROBANTES WHERE REGISTRO = " & registro, cn)

                Return cmd.ExecuteScalar

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Returns the highest NUMERO, or 0 when the table is empty; for example, with numbers 1, 2 and
    ''' 7 stored it returns 7. MAX always yields one row, holding NULL when there are no records, so
    ''' the DBNull branch is what handles the empty table.
    ''' </summary>
    Public Shared Function SELECT_MAX_NUMERO() As Integer

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT MAX(NUMERO) FROM COMPROBANTES", cn)

                Dim reader = cmd.ExecuteReader

                If reader.Read Then

                    If Not IsDBNull(reader(0)) Then

                        SELECT_MAX_NUMERO = reader(0)

                    Else

                        SELECT_MAX_NUMERO = 0

                    End If

                Else

                    SELECT_MAX_NUMERO = 0

                End If

                ' The reader is closed before the Using blocks dispose the command and then the
                ' connection.
                reader.Close()

            End Using

        End Using

    End Function

#End Region

End Class
