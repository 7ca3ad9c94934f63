/*
 * Stores one value per wheel in a four-slot array, FL, FR, RL, RR at indices 0 to 3, reachable by
 * name, by index or by enumeration in that order. The copy constructor, Clone, CloneSet and
 * ToArray copy the four element references into new storage, so reassigning slots on a copy leaves
 * the source unchanged.
 */
using BeldeVel.StrategySimulation.Parameters;
using BeldeVel.StrategySimulation.Strategy;
using Newtonsoft.Json;
using System.Collections;

namespace BeldeVel.StrategySimulation.Collections;

/// <summary>
/// Makes Json.NET write the set as an object of its public properties rather than the JSON array it
/// would pick for an IEnumerable.
/// </summary>
[JsonObject]
public class TyreSet<T> : IEnumerable<T>
{
    private T[] _tyres;

    public TyreSet()
    {
        _tyres = new T[ 4 ];
    }

    public TyreSet( T fl, T fr, T rl, T rr )
    {
        _tyres = [ fl, fr, rl, rr ];
    }

    public TyreSet( TyreSet<T> set ) : this( set.FL, set.FR, set.RL, set.RR )
    {
    }

    public T[] Clone()
    {
        return [ _tyres[ 0 ], _tyres[ 1 ], _tyres[ 2 ], _tyres[ 3 ] ];
    }

    public TyreSet<T> CloneSet()
    {
        return new TyreSet<T>( FL, FR, RL, RR );
    }

    public T FL {
        get => _tyres[ 0 ];
        set => _tyres[ 0 ] = value;
    }

    public T FR {
        get => _tyres[ 1 ];
        set => _tyres[ 1 ] = value;
    }

    public T RL {
        get => _tyres[ 2 ];
        set => _tyres[ 2 ] = value;
    }

    public T RR {
        get => _tyres[ 3 ];
        set => _tyres[ 3 ] = value;
    }

    public T this[ int index ] {
        get { return _tyres[ index ]; }
        set { _tyres[ index ] = value; }
    }

    public IEnumerator<T> GetEnumerator()
    {
        return ( (IEnumerable<T>)_tyres ).GetEnumerator();
    }

    IEnumerator IEnumerable.GetEnumerator()
    {
        return GetEnumerator();
    }

    public T[] ToArray()
    {
        return [ FL, FR, RL, RR ];
    }

    /// <summary>
    /// For reference types all four slots hold the same instance.
    /// </summary>
    public static TyreSet<T> All( T all )
    {
        return new TyreSet<T>( all, all, all, all );
    }
}
