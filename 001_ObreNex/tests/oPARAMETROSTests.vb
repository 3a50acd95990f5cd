''' <summary>
''' Checks the single parameters row. Before INSERT, EXISTE is false and each name reads as an empty
''' string. INSERT stores only the municipality, and UPDATE replaces it.
''' </summary>
Public Class oPARAMETROSTests
    Inherits BaseDePrueba

    <Fact>
    Public Sub ElMunicipioSeGuardaSeLeeYSeCambia()

        ' An empty table reads as "".
        Assert.False(oPARAMETROS.EXISTE)
        Assert.Equal("", oPARAMETROS.SELECT_NOMBRE_MUNICIPIO)
        Assert.Equal("", oPARAMETROS.SELECT_NOMBRE_LOCALIDAD)
        Assert.Equal("", oPARAMETROS.SELECT_NOMBRE_INTENDENTE)

        EnTransaccion(Sub(trs) oPARAMETROS.INSERT(trs, "San Martín"))

        ' Only the municipality is written; the NULL columns read as "".
        Assert.True(oPARAMETROS.EXISTE)
        Assert.Equal("San Martín", oPARAMETROS.SELECT_NOMBRE_MUNICIPIO)
        Assert.Equal("", oPARAMETROS.SELECT_NOMBRE_LOCALIDAD)
        Assert.Equal("", oPARAMETROS.SELECT_NOMBRE_INTENDENTE)

        ' UPDATE takes only the new municipality name, and the read that follows returns that
        ' name.
        EnTransaccion(Sub(trs) oPARAMETROS.UPDATE(trs, "Rivadavia"))

        Assert.Equal("Rivadavia", oPARAMETROS.SELECT_NOMBRE_MUNICIPIO)

    End Sub

End Class
