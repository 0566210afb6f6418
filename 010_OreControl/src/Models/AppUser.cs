/*
 * Login credentials, an email and a password, used to open a session.
 */
namespace OreControl.Models
{
    public class AppUser
    {
        public String Email { get; set; }
        public String Password { get; set; }
    }
}
