/*
 * Wraps a hardware licence key driver for the AC system: each call runs a DriverHARDKeyRENEE
 * operation, then compares the driver's shared HARDKeyEstado status string with
 * Module1.CONST_HARDKEY_ESTADO_OK. Methods that return data cut it out of HARDKeyBuffer starting
 * at offset 37. On failure they store text in mensaje_error, built from the status code and its
 * description, and return a sentinel such as "", false, int.MinValue or DateTime.MinValue. When
 * VERIFICAR_PRESENCIA_HARDKEY is false, most methods skip the driver and return fixed values. The
 * mode-specific Conectar...OK methods do not test the flag themselves; only the dispatcher does.
 */
using Microsoft.VisualBasic;
using System;
using Melrilia_Driver_HARDKey;
using System.IO;

namespace LorroRio
{
    public class DriverHardKeyAC
    {
        /// <summary>
        /// Last error text. Only failing calls set it and nothing clears it, so it is meaningful
        /// only right after a call has reported failure.
        /// </summary>
        public static string mensaje_error;
        /// <summary>
        /// When false, calls return fixed values without touching the driver: serial "999999", 255
        /// licences, a far-future expiry, and success for connect, verify and date change.
        /// </summary>
        public static bool VERIFICAR_PRESENCIA_HARDKEY = true;
      
        public static string NumeSerieHARDKey()
        {
          
            if (VERIFICAR_PRESENCIA_HARDKEY)
            {
                
                // The literal offset 44 equals Module1.CONST_HARDKEY_BYTE_NUMERO_SERIAL. Six bytes
                // are requested, and the same six are taken from the buffer below.
                DriverHARDKeyRENEE.HARDKeyLeerCadena(44,6);

                if (DriverHARDKeyRENEE.HARDKeyEstado == Module1.CONST_HARDKEY_ESTADO_OK)
                {
                    // The answer lands in HARDKeyBuffer with the data at position 37, so Substring
                    // throws if the buffer is shorter than 43 characters.
                    return DriverHARDKeyRENEE.HARDKeyBuffer.Substring(37,6);
                }
                else
                {
                    mensaje_error = "HARDKey devolvio error al invocar la lectura del número de serie número " + DriverHARDKeyRENEE.HARDKeyEstado + " - " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
                    return "";
                }
            }
            else
            {
                return "999999";
            }
            
        }

        public static bool VerificarConexionHARDKey()
        {
           if (VERIFICAR_PRESENCIA_HARDKEY)
            {
                
            // The result is true only when the status after this call equals the OK code; any
            // other code returns false and fills mensaje_error.
            DriverHARDKeyRENEE.HARDKeyVerificarConexion();

            if (DriverHARDKeyRENEE.HARDKeyEstado == Module1.CONST_HARDKEY_ESTADO_OK)
            {
                return true;
            }
            else
            {
                mensaje_error = "HARDKey devolvio error al invocar la conexión número " + DriverHARDKeyRENEE.HARDKeyEstado + " - " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
                return false;
            }
           }
           else
            {
              
               return true;
            }
          
        }

        /// <summary>
        /// Dispatches on the exact, case-sensitive strings "LOCAL", "LAN" or "IP", and only the
        /// "IP" path uses the IP argument. Any other type, including null, returns false without
        /// touching the driver. When presence checking is off, every type returns true.
        /// </summary>
        public static bool ConectarHARDKeyOK(string  TipoConexion,string IP)
        {
            
            // The if/else chain has no braces; the final else belongs to this flag test, not to
            // the type checks.
            if (VERIFICAR_PRESENCIA_HARDKEY)
               
                if(TipoConexion=="LOCAL")
                    return ConectarHARDKeyLOCALOK();
                else
                    if (TipoConexion == "LAN")
                        return ConectarHARDKeyLANOK();
                    else
                        if (TipoConexion == "IP")
                            return ConectarHARDKeyIPOK(IP);
                        else
                            return false;
    
            else
                return true;

        }


        public static bool ConectarHARDKeyLOCALOK()
        {

            // Selects local mode before opening the session. The session is opened with system
            // code CONST_HARDKEY_SITEMA_AC, the same code FinConexionHARDKey passes when closing.
            DriverHARDKeyRENEE.HARDKeyIniciarLOCAL();
            DriverHARDKeyRENEE.HARDKeyIniciarConexion(Module1.CONST_HARDKEY_SITEMA_AC);


            if (DriverHARDKeyRENEE.HARDKeyEstado == Module1.CONST_HARDKEY_ESTADO_OK)
            {
                return true;
            }
            else
            {
                mensaje_error = "Error de validación de la llave HARDKey " + DriverHARDKeyRENEE.HARDKeyEstado + " - " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
  
                return false;
            }

        }

        /// <summary>
        /// LAN mode needs HARDKey.INI to be absent from the startup folder. This is the same file
        /// ConectarHARDKeyIPOK writes the address into, so it is deleted first.
        /// </summary>
        public static bool ConectarHARDKeyLANOK()
        {
            Exception AuxEx = default;
            if (File.Exists(System.Windows.Forms.Application.StartupPath + "\\HARDKey.INI"))
            {
                try
                {
                    File.Delete(System.Windows.Forms.Application.StartupPath + "\\HARDKey.INI");
                }
                catch (Exception ex)
                {
                    // A failed delete is not reported here; the exception is kept so the existence
                    // check below can include its message.
                    AuxEx = ex;
                }
            }
            // Checking the file again, instead of relying on the try block, covers both a thrown
            // delete and a file that still exists afterwards.
            if (File.Exists(System.Windows.Forms.Application.StartupPath + "\\HARDKey.INI"))
            {
                mensaje_error = "La comprobación de la llave en red de tipo LAN requiere la eliminación del archivo HARDKey.INI pero fue imposible hacerlo.\r\n\r\nel motivo indicado por Windows es el sieguiente: " + AuxEx.Message;
                return false;
            }
            else
            {


                DriverHARDKeyRENEE.HARDKeyIniciarLAN();
                DriverHARDKeyRENEE.HARDKeyIniciarConexion(Module1.CONST_HARDKEY_SITEMA_AC);


                if (DriverHARDKeyRENEE.HARDKeyEstado == Module1.CONST_HARDKEY_ESTADO_OK)
                {
                    return true;
                }
                else
                {
                    mensaje_error = "Error de validación de la llave HARDKey " + DriverHARDKeyRENEE.HARDKeyEstado + " - " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
                    return false;
                }
            }

        }


        public static bool ConectarHARDKeyIPOK(string IP)
        {
            
            // Writes IP as key SIFACE in section SOCKET of HARDKey.INI, then starts the same LAN
            // mode that ConectarHARDKeyLANOK uses without that file. The write's return value is
            // ignored, so only the connection status reports a problem.
            mArchivosINI.Grabar_Ini("SOCKET", "SIFACE", IP, System.Windows.Forms.Application.StartupPath + "\\HARDKey.INI");

            DriverHARDKeyRENEE.HARDKeyIniciarLAN();
            DriverHARDKeyRENEE.HARDKeyIniciarConexion(Module1.CONST_HARDKEY_SITEMA_AC);


            if (DriverHARDKeyRENEE.HARDKeyEstado == Module1.CONST_HARDKEY_ESTADO_OK)
            {
                return true;
            }
            else
            {
                mensaje_error = "Error de validación de la llave HARDKey " + DriverHARDKeyRENEE.HARDKeyEstado + " - " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
  
                return false;
            }

        }


        /// <summary>
        /// Returns a licence count from 0 to 255, int.MinValue on a driver error, or 255 when
        /// checks are off.
        /// </summary>
        public static int LeerLicenciasLanHARDKey()
        {
            if (VERIFICAR_PRESENCIA_HARDKEY)
            {

                DriverHARDKeyRENEE.HARDKeyLeerCelda(Module1.CONST_HARDKEY_CELDA_LICENCIAS_LAN_AC);


                if (DriverHARDKeyRENEE.HARDKeyEstado == Module1.CONST_HARDKEY_ESTADO_OK)
                {
                    int AuxLic;
                    ushort Aux;
                    // The five characters are parsed as a decimal ushort. Non-digit text throws
                    // FormatException, and values above 65535 throw OverflowException.
                    Aux = System.Convert.ToUInt16(DriverHARDKeyRENEE.HARDKeyBuffer.Substring(37, 5));
                    // Keeps only the high byte. For example, "01536" is 1536 = 0x0600, which
                    // shifted right by 8 gives 6 licences; the low byte is ignored.
                    AuxLic = (Aux >> 8) & 0xff;
                    return AuxLic;
                }
                else
                {
                    mensaje_error = "HARDKey arrojó error al invocar la lectura del número de licencias número " + DriverHARDKeyRENEE.HARDKeyEstado + " - " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
                    return int.MinValue;
                }
            }
            else
            {
                return 255;
            }
        }
        /// <summary>
        /// Closes the session with the same system code the Conectar methods open it with. It does
        /// nothing when checks are off.
        /// </summary>
        public static void FinConexionHARDKey()
        {

            if (VERIFICAR_PRESENCIA_HARDKEY)
                DriverHARDKeyRENEE.HARDKeyFinConexion(Module1.CONST_HARDKEY_SITEMA_AC);

        }


        public static DateTime FechaVencimientoLicenciaUsoHARDKey()
        {
            if (VERIFICAR_PRESENCIA_HARDKEY)
            {
       
                // Reads eight characters at the Module1 expiry offset, in the ddMMyyyy layout that
                // CambiarFechaVencimientoLicenciaUsoHARDKey writes.
                DriverHARDKeyRENEE.HARDKeyLeerCadena(Module1.CONST_HARDKEY_BYTE_FECHA_VENCIMIENTO_LICENCIA_USO, 8);

                if (DriverHARDKeyRENEE.HARDKeyEstado == Module1.CONST_HARDKEY_ESTADO_OK)
                {
                    string AuxFecha;
                    string dd, MM, yyyy;
                    AuxFecha = DriverHARDKeyRENEE.HARDKeyBuffer.Substring(37, 8);
                    // Characters 0-1 are the day, 2-3 the month and 4-7 the year. int.Parse throws
                    // on any non-digit.
                    dd = AuxFecha.Substring(0, 2);
                    MM = AuxFecha.Substring(2, 2);
                    yyyy = AuxFecha.Substring(4, 4);
                    // DateSerial rolls out-of-range parts over instead of throwing, so a month of
                    // 13 becomes January of the following year.
                    return DateAndTime.DateSerial(int.Parse(yyyy), int.Parse(MM), int.Parse(dd));
                }
                else
                {
                    mensaje_error = "HARDKey devolvió error al invocar la lectura del vencimiento de licencia numero " + DriverHARDKeyRENEE.HARDKeyEstado + " " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
                    return DateTime.MinValue;
                }
            }
            else
            {
                // With checks off, callers always see a fixed far-future expiry.
                return new DateTime(2099, 12, 31);
            }
           
        }
        public static bool CambiarFechaVencimientoLicenciaUsoHARDKey(DateTime fecha)
        {
            if (VERIFICAR_PRESENCIA_HARDKEY)
            {
                
                // Formats the date as ddMMyyyy into the same eight bytes the reader parses, so a
                // written date reads back unchanged.
                DriverHARDKeyRENEE.HARDKeyGrabarCadena(Strings.Format(fecha, "ddMMyyyy"), Module1.CONST_HARDKEY_BYTE_FECHA_VENCIMIENTO_LICENCIA_USO, 8);

                if (DriverHARDKeyRENEE.HARDKeyEstado == Module1.CONST_HARDKEY_ESTADO_OK)
                {
                    // On success, a message box blocks until the user closes it, before true is
                    // returned.
                    Interaction.MsgBox("Cambiado a " + Strings.Format(fecha, "dd/MM/yyyy"));
                    return true;
                }
                else
                {
                    mensaje_error = "HARDKey devolvió error al invocar el cambio de la fecha de vencimiento numero " + DriverHARDKeyRENEE.HARDKeyEstado + " " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
                    return false;
                }
            }
            else
            {
              
                return true;
            }
            
        }



    }
}
