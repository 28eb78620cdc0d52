/*
 * Main only constructs a CreatePDF; nothing else runs.
 */
namespace EvriRen
{
    static class Program
    {
        static void Main()
        {
            new CreatePDF();
        }
    }
}
