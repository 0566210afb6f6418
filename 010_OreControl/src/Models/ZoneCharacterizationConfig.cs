/*
 * Configuration of one characterization field. IsNumeric is true exactly when field_type_id is 1,
 * and Decimals defaults to 2. Classifications group threshold ranges under a label.
 */
using System;
using System.Collections.Generic;

namespace OreControl.Models
{
    public class ZoneCharacterizationConfig
    {
        public Int32 id { get; set; }
        public String name { get; set; }
        public Int32 field_type_id { get; set; }
        public Boolean IsNumeric => this.field_type_id == 1;
        public Boolean IsGrade { get; set; }
        public Boolean IsWeight { get; set; }
        public String unit_symbol { get; set; }
        public Int32 Decimals { get; set; } = 2;
        public List<ZoneClassification> classifications { get; set; }
    }
}
