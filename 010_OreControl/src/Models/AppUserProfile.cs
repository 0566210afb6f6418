/*
 * A user profile with an id, an email and the ids of its works.
 */
namespace OreControl.Models
{
    public class AppUserProfile
    {
        public Int32 Id { get; set; }
        public String Email { get; set; }
        public IEnumerable<Int32> Works { get; set; }
    }
}
