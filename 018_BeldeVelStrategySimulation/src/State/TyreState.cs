/*
 * Tyre on one wheel: name, spec id, total age, age within the current stint and number of stints,
 * all settable.
 */
namespace BeldeVel.StrategySimulation.State;

public class TyreState
{
    public TyreState()
    {
    }

    public TyreState(string name, Guid spec, double age, double stintAge, int stintCount)
    {
        this.Name = name;
        this.SpecId = spec;
        this.Age = age;
        this.StintAge = stintAge;
        this.StintCount = stintCount;
    }

    /// <summary>
    /// Copies each value of state; state must not be null.
    /// </summary>
    public TyreState(TyreState state) : this(state.Name, state.SpecId, state.Age, state.StintAge, state.StintCount)
    {
    }

    public string Name { get; set; }
    public Guid SpecId { get; set; }
    public double Age { get; set; }
    public double StintAge { get; set; }
    public int StintCount { get; set; }
}
