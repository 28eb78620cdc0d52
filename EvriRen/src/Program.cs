namespace EvriRen
{
    static class Program
    {
        static void Main()
        {
            var pdfCreator = new CreatePDF();
        }
    }
}
