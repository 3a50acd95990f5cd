/*
 * Calls each public job of DriverHardKeyAC through the driver with no key attached and checks its
 * failure value: false, an empty string, int.MinValue or DateTime.MinValue. It also checks the
 * message each job leaves in the static mensaje_error. Before most calls the tests clear or preset
 * mensaje_error, so the message checked is the one that call wrote.
 */
using System;
using System.IO;
using System.Windows.Forms;
using LorroRio;
using Melrilia_Driver_HARDKey;
using Xunit;

namespace LorroRio.Tests
{
    // With no key attached, every job is refused with the driver's status and text.
    public class DriverHardKeyACTests
    {
        /// <summary>
        /// Builds the expected tail of an error message from the status the driver holds after the
        /// call under test. It fails first if that status reads as OK, so it must run after the
        /// call it checks.
        /// </summary>
        static string Estado()
        {
            Assert.NotEqual(Module1.CONST_HARDKEY_ESTADO_OK, DriverHARDKeyRENEE.HARDKeyEstado);
            return DriverHARDKeyRENEE.HARDKeyEstado + " - " + DriverHARDKeyRENEE.HARDKeyDescripcionEstado(DriverHARDKeyRENEE.HARDKeyEstado);
        }

        [Fact]
        public void ConectarLOCALEsRechazado()
        {
            Assert.True(DriverHardKeyAC.VERIFICAR_PRESENCIA_HARDKEY);
            Assert.False(DriverHardKeyAC.ConectarHARDKeyOK("LOCAL", ""));
            Assert.Equal("Error de validación de la llave HARDKey " + Estado(), DriverHardKeyAC.mensaje_error);
        }

        [Fact]
        public void ConectarIPGrabaElINIYLANLoBorra()
        {
            string ini = Path.Combine(Application.StartupPath, "HARDKey.INI");

            Assert.False(DriverHardKeyAC.ConectarHARDKeyOK("IP", "127.0.0.1"));
            // The IP mode writes HARDKey.INI beside the executable, with a SOCKET section naming
            // the given address, and still refuses the connection.
            Assert.Equal("[SOCKET]\r\nSIFACE=127.0.0.1\r\n", File.ReadAllText(ini));
            Assert.Equal("Error de validación de la llave HARDKey " + Estado(), DriverHardKeyAC.mensaje_error);

            DriverHardKeyAC.mensaje_error = null;
            Assert.False(DriverHardKeyAC.ConectarHARDKeyOK("LAN", ""));
            // LAN mode removes the INI file that the IP call wrote.
            Assert.False(File.Exists(ini));
            Assert.Equal("Error de validación de la llave HARDKey " + Estado(), DriverHardKeyAC.mensaje_error);

            DriverHardKeyAC.mensaje_error = "anterior";
            // Lower-case "lan" is not taken as a mode, so mode names are matched case-sensitively.
            // The call fails without touching mensaje_error, so the preset text survives.
            Assert.False(DriverHardKeyAC.ConectarHARDKeyOK("lan", ""));
            Assert.Equal("anterior", DriverHardKeyAC.mensaje_error);
        }

        [Fact]
        public void SinLlaveLasLecturasYElCambioFallan()
        {
            Assert.False(DriverHardKeyAC.VerificarConexionHARDKey());
            Assert.EndsWith(Estado(), DriverHardKeyAC.mensaje_error);

            DriverHardKeyAC.mensaje_error = null;
            Assert.Equal("", DriverHardKeyAC.NumeSerieHARDKey());
            Assert.EndsWith(Estado(), DriverHardKeyAC.mensaje_error);

            DriverHardKeyAC.mensaje_error = null;
            Assert.Equal(int.MinValue, DriverHardKeyAC.LeerLicenciasLanHARDKey());
            Assert.EndsWith(Estado(), DriverHardKeyAC.mensaje_error);

            DriverHardKeyAC.mensaje_error = null;
            Assert.Equal(DateTime.MinValue, DriverHardKeyAC.FechaVencimientoLicenciaUsoHARDKey());
            Assert.Contains(DriverHARDKeyRENEE.HARDKeyEstado, DriverHardKeyAC.mensaje_error);

            DriverHardKeyAC.mensaje_error = null;
            Assert.False(DriverHardKeyAC.CambiarFechaVencimientoLicenciaUsoHARDKey(new DateTime(2030, 12, 31)));
            Assert.Contains(DriverHARDKeyRENEE.HARDKeyEstado, DriverHardKeyAC.mensaje_error);

            DriverHardKeyAC.FinConexionHARDKey();
        }
    }
}
