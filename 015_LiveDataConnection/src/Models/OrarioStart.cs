/*
 * Holds one time as both a local Orario and an OrarioUTC value.
 */
using System;

namespace LiveDataConnection.Models
{
    public class OrarioStart
    {
        public DateTime Orario { get; set; }
        public DateTime OrarioUTC { get; set; }
    }
}
