/*
 * Result of a successful connect: token, profile text and selected work id.
 */
using System;

namespace OreControl.Models
{
    public class AppConnection
    {
        public String Token { get; set; }
        public String UserProfile { get; set; }
        public int WorkId { get; set; }
    }
}
