/*
 * Holds the numeric codes and the OK status string that DriverHardKeyAC passes to, and compares
 * against, the key driver.
 */
namespace LorroRio
{
    public static class Module1
    {

        public const int CONST_HARDKEY_SITEMA_AC = 9;
        public const int CONST_HARDKEY_CELDA_LICENCIAS_LAN_AC = 16;
        public const int CONST_HARDKEY_BYTE_NUMERO_SERIAL = 44;
        public const int CONST_HARDKEY_BYTE_FECHA_VENCIMIENTO_LICENCIA_USO = 50;

        public static string CONST_HARDKEY_ESTADO_OK = "00000";
    }
}
