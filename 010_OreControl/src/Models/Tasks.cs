/*
 * A task done by a machine: start and end as text, machine id and name, operator, and task type.
 */
namespace OreControl.Models
{
    public class Tasks
    {
        public string date_start { get; set; }
        public string date_end { get; set; }
        public int machinery_id { get; set; }
        public string machinery_name { get; set; }
        public string operator_name { get; set; }
        public string task_type { get; set; }
    }
}
