/*
 * Entry point on an STA thread that runs the application configuration setup.
 */
namespace RMFreeForms;

static class Program
{
    [STAThread]
    static void Main()
    {
        ApplicationConfiguration.Initialize();
    }
}
