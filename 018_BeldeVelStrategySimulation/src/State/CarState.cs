/*
 * Snapshot of one car's race state, serialized to JSON under short property names; every value is
 * fixed at construction except Tyres, which UpdateCarStateToPlan writes into and which Clone hands
 * on as the same object.
 */
using BeldeVel.StrategySimulation.Collections;
using Newtonsoft.Json;

namespace BeldeVel.StrategySimulation.State;

public class CarState
{
    public CarState(bool inPit, double distance, double stintDistance, int stintCount, double fuelRemaining, TyreSet<TyreState> tyres, Guid engineMapId, double stintStartTime, double lapStartTime )
    {
        InPit = inPit;
        Distance = distance;
        StintDistance = stintDistance;
        StintCount = stintCount;
        FuelRemaining = fuelRemaining;
        Tyres = tyres;
        EngineMapId = engineMapId;
        StintStartTime = stintStartTime;
        LapStartTime = lapStartTime;
    }
    
    /// <summary>
    /// Fits a fresh tyre at each wheel index 0 to 3 whose flag is set, taking the spec from
    /// aTyreSetIds and setting age, stint age and stint count to zero; index 2 gets the name "1-3".
    /// Both arguments must have at least four entries.
    /// </summary>
    public void UpdateCarStateToPlan(bool[] aUsePlanTyres, TyreSet<Guid> aTyreSetIds)
    {
        for(int i = 0; i < 4; i++)
        {
            if (aUsePlanTyres[i])
            {
                Tyres[i] = new TyreState("1-" + (i+1) , aTyreSetIds[i], 0.0, 0.0, 0);
            }
        }
    }
    
    [JsonProperty("ip")]
    public bool InPit { get; }
    [JsonProperty("di")]
    public double Distance { get; }
    [JsonProperty("sd")]
    public double StintDistance { get; }
    [JsonProperty("sc")]
    public int StintCount { get; }
    [JsonProperty("fr")]
    public double FuelRemaining { get; }
    [JsonProperty("t")]
    public TyreSet<TyreState> Tyres { get; set; }
    [JsonProperty("ei")]
    public Guid EngineMapId { get; }
    [JsonProperty("sst")]
    public double StintStartTime { get; }
    [JsonProperty("lst")]
    public double LapStartTime { get; }

    /// <summary>
    /// The new state gets the same TyreSet instance, so a write through Tyres[i] on either one
    /// shows on both.
    /// </summary>
    public CarState Clone()
    {
        return new CarState(InPit, Distance, StintDistance, StintCount, FuelRemaining, Tyres, EngineMapId, StintStartTime, LapStartTime);
    }
}
