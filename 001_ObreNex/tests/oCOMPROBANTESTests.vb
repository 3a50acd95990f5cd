''' <summary>
''' Checks voucher storage on a fresh database per test. INSERT returns a sequential REGISTRO that
''' does not depend on the voucher NUMERO it is given. UPDATE and DELETE act by REGISTRO, and the
''' SQL listing joins person and rubro data. Results are read through a DataTable filled by that
''' query after each transaction commits.
''' </summary>
Public Class oCOMPROBANTESTests
    Inherits BaseDePrueba

    ''' <summary>
    ''' The adapter opens its own connection from the string, so it sees only committed rows; call
    ''' it after EnTransaccion has returned.
    ''' </summary>
    Private Shared Function Listado() As DataTable

        Dim tabla As New DataTable
        Using da As New SqlDataAdapter(oCOMPROBANTES.SQL, CADENA_CONEXION_SQLSERVER(Integer.MinValue))
            da.Fill(tabla)
        End Using
        Return tabla

    End Function

    <Fact>
    Public Sub INSERT_DaElRegistro_UPDATE_LoConserva_Y_DELETE()

        Dim primero, segundo As Integer

        Assert.Equal(0, oCOMPROBANTES.SELECT_MAX_NUMERO)

        EnTransaccion(Sub(trs)
                          ' Numbers are given out of order, 10 then 7: REGISTRO still comes out 1
                          ' then 2, and the maximum afterwards is 10, the largest NUMERO, not the
                          ' latest one.
                          primero = oCOMPROBANTES.INSERT(trs, 10, #12/1/2026#, 1, "Pérez, Juan", "Tasa", 3, "")
                          segundo = oCOMPROBANTES.INSERT(trs, 7, #12/2/2026#, 1, "Pérez, Juan", "Multa", 3, "")
                      End Sub)

        Assert.Equal(1, primero)
        Assert.Equal(2, segundo)
        Assert.Equal(10, oCOMPROBANTES.SELECT_MAX_NUMERO)

        ' UPDATE finds the row by REGISTRO and rewrites its NUMERO. Afterwards the maximum is 20,
        ' and REGISTRO 1 still counts one row.
        EnTransaccion(Sub(trs) oCOMPROBANTES.UPDATE(trs, primero, 20, #12/3/2026#, 1, "Pérez, Juan", "Tasa vial", 3, "corregido"))

        Assert.Equal(1, oCOMPROBANTES.SELECT_COUNT(primero))
        Assert.Equal(20, oCOMPROBANTES.SELECT_MAX_NUMERO)
        Dim fila = Listado.Select("REGISTRO = " & primero)(0)
        Assert.Equal("Tasa vial", fila("DESCRIPCION"))
        Assert.Equal(#12/3/2026#, fila("FECHA"))
        ' The USUARIO column holds the value the base class set before the update ran.
        Assert.Equal("prueba", fila("USUARIO"))

        EnTransaccion(Sub(trs) oCOMPROBANTES.DELETE(trs, segundo))

        Assert.Equal(0, oCOMPROBANTES.SELECT_COUNT(segundo))
        Assert.Equal(1, oCOMPROBANTES.SELECT_COUNT(primero))

    End Sub

    <Fact>
    Public Sub SQL_TraeElDocumentoYElRubro_YConservaElComprobanteSinRubro()

        EnTransaccion(Sub(trs)
                          Dim persona = oTABLA_PERSONAS.INSERT(trs, "Pérez", "Juan", TiposDocumentoENUM.DNI, "20123456", #3/4/1980#, TiposSexoENUM.MASCULINO, "", "", "")
                          ' Only rubro 3 gets a row; the second voucher's code 9 has none.
                          Using cmd As New SqlCommand("INSERT INTO TABLA_RUBROS (CODIGO, DESCRIPCION) VALUES (@CODIGO, @DESCRIPCION)", trs.Connection, trs)
                              cmd.Parameters.AddWithValue("@CODIGO", 3S)
                              cmd.Parameters.AddWithValue("@DESCRIPCION", "Tasas")
                              cmd.ExecuteNonQuery()
                          End Using
                          oCOMPROBANTES.INSERT(trs, 1, #12/1/2026#, persona, "Pérez, Juan", "Tasa", 3, "")
                          oCOMPROBANTES.INSERT(trs, 2, #12/2/2026#, persona, "Pérez, Juan", "Multa", 9, "")
                      End Sub)

        Dim tabla = Listado()

        Assert.Equal(2, tabla.Rows.Count)
        Dim conRubro = tabla.Select("REGISTRO = 1")(0)
        Assert.Equal("20123456", conRubro("NUMERO_DOCUMENTO"))
        Assert.Equal("Tasas", conRubro("DESCRIPCION_RUBRO"))
        Assert.Equal("Tasa", conRubro("DESCRIPCION"))
        Dim sinRubro = tabla.Select("REGISTRO = 2")(0)
        Assert.Equal("20123456", sinRubro("NUMERO_DOCUMENTO"))
        ' The voucher with rubro 9 is still listed, with its person's document number, while its
        ' rubro description is NULL, so unmatched rubros do not drop rows.
        Assert.Equal(DBNull.Value, sinRubro("DESCRIPCION_RUBRO"))

    End Sub

End Class
