// Stand-in for the HARDKey device driver, which these machines lack. No key is ever attached:
// every call that needs the key leaves a status other than "00000" in HARDKeyEstado, and
// HARDKeyDescripcionEstado gives its text. Nothing here can attach a key or open a connection.
namespace Melrilia_Driver_HARDKey
{
    public static class DriverHARDKeyRENEE
    {
        const string ESTADO_SIN_LLAVE_LOCAL = "00001";
        const string ESTADO_SIN_LLAVE_LAN = "00002";
        const string ESTADO_SIN_CONEXION = "00003";

        public static string HARDKeyEstado = ESTADO_SIN_CONEXION;
        public static string HARDKeyBuffer = "";

        static bool modoLAN;

        public static void HARDKeyIniciarLOCAL() { modoLAN = false; }

        public static void HARDKeyIniciarLAN() { modoLAN = true; }

        public static void HARDKeyIniciarConexion(int sistema)
        {
            Fallar(modoLAN ? ESTADO_SIN_LLAVE_LAN : ESTADO_SIN_LLAVE_LOCAL);
        }

        public static void HARDKeyVerificarConexion() { Fallar(ESTADO_SIN_CONEXION); }

        public static void HARDKeyLeerCadena(int posicion, int largo) { Fallar(ESTADO_SIN_CONEXION); }

        public static void HARDKeyLeerCelda(int celda) { Fallar(ESTADO_SIN_CONEXION); }

        public static void HARDKeyGrabarCadena(string cadena, int posicion, int largo) { Fallar(ESTADO_SIN_CONEXION); }

        public static void HARDKeyFinConexion(int sistema) { Fallar(ESTADO_SIN_CONEXION); }

        public static string HARDKeyDescripcionEstado(string estado)
        {
            switch (estado)
            {
                case ESTADO_SIN_LLAVE_LOCAL: return "No se encontró la llave HARDKey en este equipo";
                case ESTADO_SIN_LLAVE_LAN: return "No se encontró un servidor de llaves HARDKey en la red";
                case ESTADO_SIN_CONEXION: return "No hay conexión abierta con la llave HARDKey";
                default: return "Estado desconocido";
            }
        }

        static void Fallar(string estado)
        {
            HARDKeyEstado = estado;
            HARDKeyBuffer = "";
        }
    }
}
