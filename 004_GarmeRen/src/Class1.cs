/*
 * Declares an empty public class with no members or behavior.
 */
namespace GarmeRen
{
    public class Class1
    {
    }
}
