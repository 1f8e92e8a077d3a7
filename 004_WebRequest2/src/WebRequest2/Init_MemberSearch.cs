/*
 * Declares an empty class, Init_MemberSearch, with no members.
 */
namespace WebRequest2
{
    class Init_MemberSearch
    {
    }
}
