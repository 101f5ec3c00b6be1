using System.IO;
using BusinessLogUpdater;

namespace Blog.Localizer
{
    /// <summary>
    /// Translated texts from translate.xml, which lies beside this assembly, so every program that
    /// loads it reads the same file.
    /// </summary>
    public static class Traduzioni
    {
        static TranslateManager TM = new TranslateManager(Path.Combine(Path.GetDirectoryName(typeof(Traduzioni).Assembly.Location), "translate.xml"), false);

        public static string Traduci(string Chiave, string Lingua)
        {
            return TM.LeggiValore(Chiave, Lingua);
        }
    }
}
