/*
 * Declares an empty class, Init_ProvPage, with no members.
 */
namespace WebRequest2
{
    class Init_ProvPage
    {
    }
}
