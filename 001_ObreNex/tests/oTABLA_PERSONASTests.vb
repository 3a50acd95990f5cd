''' <summary>
''' Checks person storage. INSERT numbers people from 1 in insertion order. A lookup by document
''' type and number returns the person number, or 0 when nothing matches. SELECT_NOMBRE gives
''' "surname, first name". The Alta helper fixes every field except surname, document type and
''' number, so each test varies only those.
''' </summary>
Public Class oTABLA_PERSONASTests
    Inherits BaseDePrueba

    Private Shared Function Alta(trs As SqlTransaction, apellido As String, tipo As TiposDocumentoENUM, documento As String) As Integer

        Return oTABLA_PERSONAS.INSERT(trs, apellido, "Juan", tipo, documento, #3/4/1980#, TiposSexoENUM.MASCULINO, "argentina", "Belgrano 10", "")

    End Function

    <Fact>
    Public Sub INSERT_NumeraDesdeUno_UPDATE_Y_DELETE()

        Dim primero, segundo As Integer

        Assert.Equal(0, oTABLA_PERSONAS.SELECT_MAX_NUMERO)

        EnTransaccion(Sub(trs)
                          primero = Alta(trs, "Pérez", TiposDocumentoENUM.DNI, "20123456")
                          segundo = Alta(trs, "Sosa", TiposDocumentoENUM.DNI, "30123456")
                      End Sub)

        Assert.Equal(1, primero)
        Assert.Equal(2, segundo)
        Assert.Equal(2, oTABLA_PERSONAS.SELECT_MAX_NUMERO)

        EnTransaccion(Sub(trs) oTABLA_PERSONAS.UPDATE(trs, 1, "Gómez", "Ana", TiposDocumentoENUM.LC, "555", #1/2/1990#, TiposSexoENUM.FEMENINO, "", "", ""))

        Assert.Equal("Gómez, Ana", oTABLA_PERSONAS.SELECT_NOMBRE(1))
        ' After UPDATE, the person is found under the new type LC and number "555".
        Assert.Equal(1, oTABLA_PERSONAS.SELECT_NUMERO(TiposDocumentoENUM.LC, "555"))

        EnTransaccion(Sub(trs) oTABLA_PERSONAS.DELETE(trs, 2))

        Assert.True(oTABLA_PERSONAS.EXISTE(1))
        Assert.False(oTABLA_PERSONAS.EXISTE(2))
        ' With person 2 deleted, the maximum drops to 1, so it reflects the rows still present.
        Assert.Equal(1, oTABLA_PERSONAS.SELECT_MAX_NUMERO)

    End Sub

    <Fact>
    Public Sub SELECT_NUMERO_BuscaPorTipoYNumeroDeDocumento()

        EnTransaccion(Sub(trs)
                          Alta(trs, "Pérez", TiposDocumentoENUM.DNI, "20123456")
                          Alta(trs, "Sosa", TiposDocumentoENUM.LE, "")
                      End Sub)

        Assert.Equal(1, oTABLA_PERSONAS.SELECT_NUMERO(TiposDocumentoENUM.DNI, "20123456"))
        ' The document type is part of the match: the same number under LE finds nothing and
        ' returns 0, not an exception.
        Assert.Equal(0, oTABLA_PERSONAS.SELECT_NUMERO(TiposDocumentoENUM.LE, "20123456"))
        Assert.Equal(0, oTABLA_PERSONAS.SELECT_NUMERO(TiposDocumentoENUM.DNI, "99"))
        ' A missing document number is searched as "".
        Assert.Equal(2, oTABLA_PERSONAS.SELECT_NUMERO(TiposDocumentoENUM.LE, Nothing))

        Assert.Equal("Pérez, Juan", oTABLA_PERSONAS.SELECT_NOMBRE(1))
        ' Returns the document number as stored text, with no padding or reformatting.
        Assert.Equal("20123456", oTABLA_PERSONAS.SELECT_NUMERO_DOCUMENTO(1))

    End Sub

End Class
