''' <summary>
''' Document type codes, kept in the TINYINT column TIPO_DOCUMENTO.
''' </summary>
Public Enum TiposDocumentoENUM As Byte
    DNI = 1
    LE = 2
    LC = 3
End Enum

''' <summary>
''' Sex codes, kept in the TINYINT column TIPO_SEXO.
''' </summary>
Public Enum TiposSexoENUM As Byte
    MASCULINO = 1
    FEMENINO = 2
End Enum
