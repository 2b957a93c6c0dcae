namespace TiendaOnLine
{
    /// <summary>
    /// A database column (CamposFB) and the shop field (CamposTO) that it corresponds to.
    /// </summary>
    public class DatosCampos
    {
        public string CamposFB { get; set; }
        public string CamposTO { get; set; }
    }
}
