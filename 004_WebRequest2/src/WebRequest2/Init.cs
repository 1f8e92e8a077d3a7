/*
 * Declares an empty class, Init, with no members.
 */
namespace WebRequest2
{
    class Init
    {
    }
}
