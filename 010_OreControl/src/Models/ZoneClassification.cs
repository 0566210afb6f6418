/*
 * A named classification made up of a list of labelled thresholds.
 */
using System;
using System.Collections.Generic;

namespace OreControl.Models
{
    public class ZoneClassification
    {
        public String classification { get; set; }
        public List<ZoneThreshold> thresholds { get; set; }
    }
}
