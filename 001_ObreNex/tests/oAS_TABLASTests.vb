''' <summary>
''' Checks the per-table version registry. INICIALIZA registers each created table at the base
''' version, SELECT_VERSION and EXISTE read one entry, and UPDATE and DELETE change a single entry
''' while the others stay as they were. Running INICIALIZA a second time fails on the primary key.
''' </summary>
Public Class oAS_TABLASTests
    Inherits BaseDePrueba

    <Fact>
    Public Sub INICIALIZA_RegistraCadaTablaEnLaVersionBase()

        EnTransaccion(Sub(trs)
                          oAS_TABLAS.INICIALIZA(trs)

                          Assert.Equal(oVERSION.CONST_VERSION_BASE, oAS_TABLAS.SELECT_VERSION(trs, "TABLA_PERSONAS"))
                          ' A table with no entry reads as version 0 instead of raising an error.
                          Assert.Equal(0, oAS_TABLAS.SELECT_VERSION(trs, "DESCONOCIDA"))
                          Assert.True(oAS_TABLAS.EXISTE(trs, "COMPROBANTES"))
                          Assert.False(oAS_TABLAS.EXISTE(trs, "DESCONOCIDA"))

                          oAS_TABLAS.UPDATE(trs, "COMPROBANTES", 2, #6/1/2020#)
                          Assert.Equal(2, oAS_TABLAS.SELECT_VERSION(trs, "COMPROBANTES"))
                          Assert.Equal(oVERSION.CONST_VERSION_BASE, oAS_TABLAS.SELECT_VERSION(trs, "PARAMETROS"))

                          oAS_TABLAS.DELETE(trs, "COMPROBANTES")
                          Assert.False(oAS_TABLAS.EXISTE(trs, "COMPROBANTES"))
                          Assert.True(oAS_TABLAS.EXISTE(trs, "PARAMETROS"))
                      End Sub)

    End Sub

    <Fact>
    Public Sub INICIALIZA_DosVecesChocaConLaClavePrimaria()

        ' This call commits first, so the second one meets rows already present; its SqlException
        ' also rolls that transaction back.
        EnTransaccion(AddressOf oAS_TABLAS.INICIALIZA)

        Assert.Throws(Of SqlException)(Sub() EnTransaccion(AddressOf oAS_TABLAS.INICIALIZA))

    End Sub

End Class
