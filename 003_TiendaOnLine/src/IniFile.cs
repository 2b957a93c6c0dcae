using System;
using System.IO;

namespace TiendaOnLine
{
    /// <summary>
    /// Reads an ini file: "[Section]" lines open a section and "Key=Value" lines give its keys.
    /// Sections and keys are found without regard to case; a missing one reads as "".
    /// </summary>
    public class IniFile
    {
        private readonly string cFichero;

        public IniFile(string cFichero)
        {
            this.cFichero = cFichero;
        }

        public string Read(string cClave, string cSeccion)
        {
            string cSeccionActual = "";
            foreach (string cLinea in File.ReadAllLines(cFichero))
            {
                string cTexto = cLinea.Trim();
                int nIgual = cTexto.IndexOf('=');
                if (cTexto.StartsWith("[") && cTexto.EndsWith("]"))
                {
                    cSeccionActual = cTexto.Substring(1, cTexto.Length - 2).Trim();
                }
                else if (nIgual > 0 && cSeccionActual.Equals(cSeccion, StringComparison.OrdinalIgnoreCase)
                    && cTexto.Substring(0, nIgual).Trim().Equals(cClave, StringComparison.OrdinalIgnoreCase))
                {
                    return cTexto.Substring(nIgual + 1).Trim();
                }
            }
            return "";
        }
    }
}
