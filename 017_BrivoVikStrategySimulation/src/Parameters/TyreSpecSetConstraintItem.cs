/*
 * Describes one corner of a tyre-set constraint as a Guid id, a name and a reused flag. The JSON
 * constructor maps its reused parameter onto IsReused.
 */
using System;
using Newtonsoft.Json;

namespace BrivoVik.StrategySimulation.Parameters
{
    public class TyreSpecSetConstraintItem
    {
        [JsonConstructor]
        public TyreSpecSetConstraintItem(bool reused, Guid id, string name)
        {
            IsReused = reused;
            Id = id;
            Name = name;
        }
        public TyreSpecSetConstraintItem()
        { }
        public bool IsReused { get; set; }
        public Guid Id { get; set; }
        public string Name { get; set; }
    }
}
