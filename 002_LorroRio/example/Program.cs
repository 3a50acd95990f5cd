/*
 * Connects to the hardware key in the mode named on the command line, LOCAL with no address when
 * none is given. It then prints the connection check, serial number, LAN licence count and expiry
 * date before closing the connection, and it runs these readings even when connecting fails.
 */
using System;
using LorroRio;

namespace LorroRioEjemplo
{
    // Usage: LorroRioEjemplo.exe LOCAL|LAN|IP [address]
    static class Program
    {
        static void Main(string[] args)
        {
            string tipo = args.Length > 0 ? args[0] : "LOCAL";
            string ip = args.Length > 1 ? args[1] : "";

            if (DriverHardKeyAC.ConectarHARDKeyOK(tipo, ip))
                Console.WriteLine("Conectado (" + tipo + ")");
            else
                Console.WriteLine("Sin conexión (" + tipo + "): " + DriverHardKeyAC.mensaje_error);

            bool conectada = DriverHardKeyAC.VerificarConexionHARDKey();
            Mostrar("Conexión verificada", conectada, conectada);
            string serie = DriverHardKeyAC.NumeSerieHARDKey();
            Mostrar("Número de serie", serie, serie != "");
            int licencias = DriverHardKeyAC.LeerLicenciasLanHARDKey();
            Mostrar("Licencias LAN", licencias, licencias != int.MinValue);
            DateTime vencimiento = DriverHardKeyAC.FechaVencimientoLicenciaUsoHARDKey();
            Mostrar("Vencimiento", vencimiento.ToString("dd/MM/yyyy"), vencimiento != DateTime.MinValue);

            DriverHardKeyAC.FinConexionHARDKey();
        }

        /// <summary>
        /// Prints one reading and, when correcto is false, the driver's latest mensaje_error.
        /// Callers pass false for a failed check, an empty serial, int.MinValue licences or a
        /// DateTime.MinValue expiry.
        /// </summary>
        static void Mostrar(string nombre, object valor, bool correcto)
        {
            Console.WriteLine(nombre + ": " + valor + (correcto ? "" : " - " + DriverHardKeyAC.mensaje_error));
        }
    }
}
