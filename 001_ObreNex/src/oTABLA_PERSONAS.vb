' Manages the TABLA_PERSONAS table of people, keyed by NUMERO. INSERT allocates the next NUMERO
' and returns it, and INSERT, UPDATE and DELETE all run on the caller's transaction. The lookup
' functions each open their own connection from CADENA_CONEXION_SQLSERVER(Integer.MinValue).
' SELECT_NUMERO finds a person from a document type and number. SELECT_NOMBRE and
' SELECT_NUMERO_DOCUMENTO go the other way, from NUMERO to display values. Writes also store the
' USUARIO value in scope when they run.
Imports System.Data.SqlClient

Public Class oTABLA_PERSONAS

#Region "CREATEDB"
    Public Shared Sub CREATE(trs As SqlTransaction)

        ' TIPO_DOCUMENTO and TIPO_SEXO hold enum values in TINYINT columns, so those values must
        ' fit in 0–255. FECHA_NACIMIENTO is a DATE, so any time part of the value passed in is
        ' dropped.
        Dim sql As String = "CREATE TABLE TABLA_PERSONAS " _
                           & "(NUMERO INTEGER NOT NULL, " _
                           & "APELLIDO NVARCHAR(30), " _
                           & "NOMBRE NVARCHAR(60), " _
                           & "TIPO_DOCUMENTO TINYINT, " _
                           & "NUMERO_DOCUMENTO NVARCHAR(15), " _
                           & "FECHA_NACIMIENTO DATE, " _
                           & "TIPO_SEXO TINYINT, " _
                           & "NACIONALIDAD NVARCHAR(50), " _
                           & "DIRECCION NVARCHAR(50), " _
                           & "OBSERVACIONES NVARCHAR(255), " _
                           & "F_ALTA DATETIME, " _
                           & "F_MODI DATETIME, " _
                           & "USUARIO NVARCHAR(30), " _
                           & "CONSTRAINT PK_TABLA_PERSONAS PRIMARY KEY (NUMERO))"

        Using cmd As New SqlCommand(sql, trs.Connection, trs)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

#End Region


#Region "CRUD"

    Public Shared Function INSERT(trs As SqlTransaction, apellido As String, nombre As String, _
                                  tipo_documento As TiposDocumentoENUM, numero_documento As String, fecha_nacimiento As Date, _
                                  tipo_sexo As TiposSexoENUM, nacionalidad As String, direccion As String, observaciones As String) As Integer

        Dim numero As Integer

        ' The next key is MAX(NUMERO) + 1, read on the caller's transaction. For example, a
        ' maximum of 9 gives 10, and an empty table, where MAX is NULL, gives 1.
        Using cmd As New SqlCommand("SELECT MAX(NUMERO) FROM TABLA_PERSONAS", trs.Connection, trs)

            Dim reader = cmd.ExecuteReader

            ' The result of Read is not checked. An aggregate with no GROUP BY always returns
            ' exactly one row, so reader(0) is always present.
            reader.Read()

            If Not IsDBNull(reader(0)) Then

                numero = CInt(reader(0)) + 1

            Else

                numero = 1

            End If

            ' Closing the reader frees the connection so the INSERT below can run on it.
            reader.Close()

        End Using

        Using cmd As New SqlCommand("INSERT INTO TABLA_PERSONAS " _
                           & "(NUMERO, " _
                           & "APELLIDO, " _
                           & "NOMBRE, " _
                           & "TIPO_DOCUMENTO, " _
                           & "NUMERO_DOCUMENTO, " _
                           & "FECHA_NACIMIENTO, " _
                           & "TIPO_SEXO, " _
                           & "NACIONALIDAD, " _
                           & "DIRECCION, " _
                           & "OBSERVACIONES, " _
                           & "F_ALTA, " _
                           & "USUARIO) VALUES " _
                           & "(@NUMERO, " _
                           & "@APELLIDO, " _
                           & "@NOMBRE, " _
                           & "@TIPO_DOCUMENTO, " _
                           & "@NUMERO_DOCUMENTO, " _
                           & "@FECHA_NACIMIENTO, " _
                           & "@TIPO_SEXO, " _
                           & "@NACIONALIDAD, " _
                           & "@DIRECCION, " _
                           & "@OBSERVACIONES, " _
                           & "@F_ALTA, " _
                           & "@USUARIO)", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@NUMERO", numero)
            cmd.Parameters.AddWithValue("@APELLIDO", apellido)
            cmd.Parameters.AddWithValue("@NOMBRE", nombre)
            ' The enum is passed as its underlying numeric value, and that is what lands in the
            ' TINYINT column.
            cmd.Parameters.AddWithValue("@TIPO_DOCUMENTO", tipo_documento)
            cmd.Parameters.AddWithValue("@NUMERO_DOCUMENTO", numero_documento)
            cmd.Parameters.AddWithValue("@FECHA_NACIMIENTO", fecha_nacimiento)
            cmd.Parameters.AddWithValue("@TIPO_SEXO", tipo_sexo)
            cmd.Parameters.AddWithValue("@NACIONALIDAD", nacionalidad)
            cmd.Parameters.AddWithValue("@DIRECCION", direccion)
            cmd.Parameters.AddWithValue("@OBSERVACIONES", observaciones)
            cmd.Parameters.AddWithValue("@F_ALTA", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)

            cmd.ExecuteNonQuery()

        End Using

        Return numero

    End Function

    Public Shared Sub UPDATE(trs As SqlTransaction, numero As Integer, apellido As String, nombre As String, _
                             tipo_documento As TiposDocumentoENUM, numero_documento As String, fecha_nacimiento As Date, _
                             tipo_sexo As TiposSexoENUM, nacionalidad As String, direccion As String, observaciones As String)

        Using cmd As New SqlCommand("UPDATE TABLA_PERSONAS SET " _
                           & "NUMERO = @NUMERO, " _
                           & "APELLIDO = @APELLIDO, " _
                           & "NOMBRE = @NOMBRE, " _
                           & "TIPO_DOCUMENTO = @TIPO_DOCUMENTO, " _
                           & "NUMERO_DOCUMENTO = @NUMERO_DOCUMENTO, " _
                           & "FECHA_NACIMIENTO = @FECHA_NACIMIENTO, " _
                           & "TIPO_SEXO = @TIPO_SEXO, " _
                           & "NACIONALIDAD = @NACIONALIDAD, " _
                           & "DIRECCION = @DIRECCION, " _
                           & "OBSERVACIONES = @OBSERVACIONES, " _
                           & "F_MODI = @F_MODI, " _
                           & "USUARIO = @USUARIO " _
                           & "WHERE NUMERO = @NUMERO", trs.Connection, trs)

            cmd.Parameters.AddWithValue("@NUMERO", numero)
            cmd.Parameters.AddWithValue("@APELLIDO", apellido)
            cmd.Parameters.AddWithValue("@NOMBRE", nombre)
            cmd.Parameters.AddWithValue("@TIPO_DOCUMENTO", tipo_documento)
            cmd.Parameters.AddWithValue("@NUMERO_DOCUMENTO", numero_documento)
            cmd.Parameters.AddWithValue("@FECHA_NACIMIENTO", fecha_nacimiento)
            cmd.Parameters.AddWithValue("@TIPO_SEXO", tipo_sexo)
            cmd.Parameters.AddWithValue("@NACIONALIDAD", nacionalidad)
            cmd.Parameters.AddWithValue("@DIRECCION", direccion)
            cmd.Parameters.AddWithValue("@OBSERVACIONES", observaciones)
            cmd.Parameters.AddWithValue("@F_MODI", Date.Now)
            cmd.Parameters.AddWithValue("@USUARIO", USUARIO)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Deleting a number that does not exist affects no rows. The shown code does not check whether
    ''' any comprobante still refers to this person.
    ''' </summary>
    Public Shared Sub DELETE(trs As SqlTransaction, numero As Integer)

        Using cmd As New SqlCommand("DELETE FROM TABLA_PERSONAS WHERE NUMERO = " & numero, trs.Connection, trs)

            cmd.ExecuteNonQuery()

        End Using

    End Sub

    ''' <summary>
    ''' Uses its own connection, so rows written in an uncommitted caller transaction are outside
    ''' its scope. The key is unique, so the count is 0 or 1.
    ''' </summary>
    Public Shared Function EXISTE(numero As Integer) As Boolean

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT COUNT(*) FROM TABLA_PERSONAS WHERE NUMERO = " & numero, cn)

                If CLng(cmd.ExecuteScalar) > 0 Then

                    EXISTE = True

                Else

                    EXISTE = False

                End If

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Returns the highest NUMERO, or 0 when the table is empty. MAX always returns one row, so the
    ''' unchecked Read is enough here.
    ''' </summary>
    Public Shared Function SELECT_MAX_NUMERO() As Integer

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT MAX(NUMERO) FROM TABLA_PERSONAS", cn)

                Dim reader = cmd.ExecuteReader

                reader.Read()

                If Not IsDBNull(reader(0)) Then

                    SELECT_MAX_NUMERO = reader(0)

                Else

                    SELECT_MAX_NUMERO = 0

                End If

                reader.Close()

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Returns the NUMERO of the first person whose document type and number match, or 0 when none
    ''' does. Because 0 is never allocated by INSERT, it works as a "not found" marker.
    ''' </summary>
    Public Shared Function SELECT_NUMERO(tipo_documento As TiposDocumentoENUM, numero_documento As String) As Integer

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            ' Concatenating the enum into the text inserts its numeric value, which matches what
            ' INSERT stored in the TINYINT column.
            Using cmd As New SqlCommand("SELECT NUMERO FROM TABLA_PERSONAS WHERE TIPO_DOCUMENTO = " & tipo_documento & " AND NUMERO_DOCUMENTO = @NUMERO_DOCUMENTO", cn)

                ' A Nothing document number is sent as an empty string, so the query matches rows
                ' whose NUMERO_DOCUMENTO is an empty string rather than rows where it is NULL.
                cmd.Parameters.AddWithValue("@NUMERO_DOCUMENTO", If(numero_documento, ""))

                Dim reader = cmd.ExecuteReader

                If reader.Read Then

                    SELECT_NUMERO = reader(0)

                Else

                    SELECT_NUMERO = 0

                End If

                reader.Close()

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Builds "APELLIDO, NOMBRE"; for example, APELLIDO "A" and NOMBRE "B" give "A, B". If either
    ''' column is NULL, the + concatenation yields NULL, ExecuteScalar returns DBNull, and ToString
    ''' gives an empty string. If no row matches, ExecuteScalar returns Nothing and the ToString
    ''' call throws.
    ''' </summary>
    Public Shared Function SELECT_NOMBRE(numero As Integer) As String

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT APELLIDO + ', ' + NOMBRE AS NOMBRE FROM TABLA_PERSONAS WHERE NUMERO = @NUMERO", cn)

                cmd.Parameters.AddWithValue("@NUMERO", numero)

                SELECT_NOMBRE = cmd.ExecuteScalar.ToString

            End Using

        End Using

    End Function

    ''' <summary>
    ''' Returns the stored document number as text. A NULL value comes back as an empty string, and
    ''' a missing person makes ExecuteScalar return Nothing, so ToString throws.
    ''' </summary>
    Public Shared Function SELECT_NUMERO_DOCUMENTO(numero As Integer) As String

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using cmd As New SqlCommand("SELECT NUMERO_DOCUMENTO AS NOMBRE FROM TABLA_PERSONAS WHERE NUMERO = @NUMERO", cn)

                cmd.Parameters.AddWithValue("@NUMERO", numero)

                SELECT_NUMERO_DOCUMENTO = cmd.ExecuteScalar.ToString

            End Using

        End Using

    End Function
#End Region
End Class
