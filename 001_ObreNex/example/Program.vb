''' <summary>
''' On a new database: creates every table, registers the base versions and the municipality,
''' then a person and a voucher for that person, and prints them with the voucher listing.
''' Usage: ObreNexEjemplo.exe MUNICIPIO APELLIDO NOMBRE DOCUMENTO DESCRIPCION
''' </summary>
Module Program

    Sub Main(args As String())

        USUARIO = "ejemplo"

        Dim numero As Integer

        Using cn As New SqlConnection(CADENA_CONEXION_SQLSERVER(Integer.MinValue))

            cn.Open()

            Using trs = cn.BeginTransaction()

                ' Each CREATE throws SqlException if its table already exists, and a second
                ' INICIALIZA breaks the registry's primary key, so a rerun on the same database
                ' fails and leaving the Using rolls this first transaction back.
                oAS_TABLAS.CREATE(trs)
                oPARAMETROS.CREATE(trs)
                oTABLA_PERSONAS.CREATE(trs)
                oCOMPROBANTES.CREATE(trs)
                oTABLA_RUBROS.CREATE(trs)
                oAS_TABLAS.INICIALIZA(trs)
                oPARAMETROS.INSERT(trs, args(0))
                trs.Commit()

            End Using

            Using trs = cn.BeginTransaction()

                numero = oTABLA_PERSONAS.INSERT(trs, args(1), args(2), TiposDocumentoENUM.DNI, args(3), #1/1/1980#, TiposSexoENUM.MASCULINO, "", "", "")
                ' SELECT_MAX_NUMERO reads 0 on an empty table, so the first voucher gets number 1;
                ' rubro code 0 has no row in TABLA_RUBROS, so the listing still shows the voucher
                ' but with a NULL rubro description.
                oCOMPROBANTES.INSERT(trs, oCOMPROBANTES.SELECT_MAX_NUMERO + 1, Date.Today, numero, args(1) & ", " & args(2), args(4), 0, "")
                trs.Commit()

            End Using

            Console.WriteLine("Municipio: " & oPARAMETROS.SELECT_NOMBRE_MUNICIPIO)
            Console.WriteLine("Persona " & numero & ": " & oTABLA_PERSONAS.SELECT_NOMBRE(numero) & " - documento " & oTABLA_PERSONAS.SELECT_NUMERO_DOCUMENTO(numero))

            Using cmd As New SqlCommand(oCOMPROBANTES.SQL, cn)

                Using reader = cmd.ExecuteReader

                    While reader.Read

                        ' DBNull.ToString returns an empty string, so a voucher without a matching
                        ' rubro prints nothing after its code.
                        Console.WriteLine("Comprobante " & reader("REGISTRO") & " nro " & reader("NUMERO") & " del " & Format(reader("FECHA"), "dd/MM/yyyy") & ": " & _
                                          reader("NOMBRE_PERSONA") & " (" & reader("NUMERO_DOCUMENTO") & ") " & reader("DESCRIPCION") & " rubro " & reader("CODIGO_RUBRO") & " " & reader("DESCRIPCION_RUBRO").ToString)

                    End While

                End Using

            End Using

        End Using

    End Sub

End Module
