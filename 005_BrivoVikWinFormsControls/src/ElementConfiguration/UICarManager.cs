/*
 * Keeps the UI-side set of cars in step with incoming update messages. A car message either
 * updates the colour and category of a known car or, for an Add message about an unknown ID,
 * builds a new car through the supplied creator and registers it. Every car is indexed by CarID in
 * a lookup dictionary next to the caller-owned list, and every lookup by ID goes through that
 * dictionary rather than the list. Category and tyre manufacturer colours are kept in separate
 * maps keyed by ID, and a missing ID yields Color.Empty. Reset runs the optional disposer over the
 * list, then empties the list, the lookup and the category colours.
 */
using BrivoVik.Core.Definitions.UIUpdate.Implementations.Messages;

using System.Drawing;


namespace BrivoVik.WinFormsControls.ElementConfiguration;

public class UICarManager<T> where T : BaseUICar
{
    /// <summary>
    /// Turns a car message into a new T; it is called only from HandleCarUIUpdateMessage, for Add
    /// messages about IDs not yet in the lookup.
    /// </summary>
    private readonly Func<CarUIUpdateMessage, T> _carCreator;

    /// <summary>
    /// Supplied by the caller and cleared in place by Reset, so the caller's own collection is
    /// emptied as well.
    /// </summary>
    protected readonly IList<T> _listOfCars;

    private readonly Color _defaultColour;
    /// <summary>
    /// Optional hooks: when the adder is null, AddCar adds straight to the list, and when the
    /// disposer is null, Reset skips disposal.
    /// </summary>
    private readonly Action<T> _carAdder;
    private readonly Action<T> _carDisposer;

    // This is to speed up access to cars by ID, rather than searching for them in _listOfCars
    private readonly System.Collections.Generic.Dictionary<string, T> _carLookup = new System.Collections.Generic.Dictionary<string, T>();
    private readonly System.Collections.Generic.Dictionary<string, Color> myCategoryColourDictionary = new System.Collections.Generic.Dictionary<string, Color>();
    private readonly System.Collections.Generic.Dictionary<string, Color> myTyreManufacturerColourDictionary = new System.Collections.Generic.Dictionary<string, Color>();
  
    // aCarAdder exists so we can do something with the elements on the UI,
    // rather than just adding to the collection like with a mere chart.

    public UICarManager(Color aDefaultColour, IList<T> aListOfCars, Func<CarUIUpdateMessage, T> aCarCreator)
    {
        _defaultColour = aDefaultColour;
        _listOfCars = aListOfCars;
        _carCreator = aCarCreator;
    }

    public UICarManager(Color aDefaultColour, IList<T> aListOfCars, Func<CarUIUpdateMessage, T> aCarCreator, Action<T> aCarAdder)
        : this(aDefaultColour, aListOfCars, aCarCreator)
    {
        _carAdder = aCarAdder;
    }

    /// <summary>
    /// Chains through the other constructors, so the colour, list and creator are all assigned in
    /// the first constructor.
    /// </summary>
    public UICarManager(Color aDefaultColour, IList<T> aListOfCars, Func<CarUIUpdateMessage, T> aCarCreator, Action<T> aCarAdder = null, Action<T> disposeCar = null)
        : this(aDefaultColour, aListOfCars, aCarCreator, aCarAdder)
    {
        _carDisposer = disposeCar;
    }

    /// <summary>
    /// When an adder is set it takes the place of the list insertion, so the car reaches
    /// _listOfCars only if the adder puts it there. The lookup entry is written either way, and a
    /// second car with the same CarID replaces the first one in the lookup.
    /// </summary>
    public void AddCar(T aCar)
    {
        if (_carAdder != null)
        {
            _carAdder(aCar);
        }
        else
        {
            _listOfCars.Add(aCar);
        }

        _carLookup[aCar.CarID] = aCar;
    }


    // Used to add a car whose UI is already present (i.e. loading from xml file), but where we need to be able to look it up later.
    public void RegisterExistingCar(T aCar)
    {
        _carLookup[aCar.CarID] = aCar;
    }

    /// <summary>
    /// Returns false for an unknown ID without touching anything. Setting CarColor runs the car's
    /// OnCarColourChanged hook. Example: a call with the same colour but a category change from
    /// "GT" to "LMP" returns true.
    /// </summary>
    public bool UpdateBasicCarInfo(string aCarID, Color aCarColour, string aCategoryID)
    {
        if (!_carLookup.TryGetValue(aCarID, out T existingCar))
        {
            return false;
        }

        var hasChanges = false;

        if (existingCar.CarColor != aCarColour)
        {
            existingCar.CarColor = aCarColour;
            hasChanges = true;
        }

        // A category argument equal to this literal leaves the car's category unchanged, while the
        // colour can still be updated.
        if (aCategoryID != "%^&*&^%" && existingCar.CategoryID != aCategoryID)
        {
            existingCar.CategoryID = aCategoryID;
            hasChanges = true;
        }
       
        return hasChanges;
    }

    /// <summary>
    /// Disposal runs before Clear so each car in the list can still be reached. A car known only
    /// through RegisterExistingCar leaves the lookup without being disposed unless it is also in
    /// the list.
    /// </summary>
    public virtual void Reset()
    {
        if (_carDisposer != null)
        {
            foreach (var car in _listOfCars)
            {
                _carDisposer(car);
            }
        }

        _listOfCars.Clear();
        _carLookup.Clear();
        myCategoryColourDictionary.Clear();
    }

    public void SetCategoryColour(string aCategoryID, Color aCategoryColour)
    {
        myCategoryColourDictionary[aCategoryID] = aCategoryColour;
    }

    /// <summary>
    /// An unknown category ID yields Color.Empty instead of throwing.
    /// </summary>
    public Color GetCategoryColour(string aCategoryID)
    {
        if (!myCategoryColourDictionary.TryGetValue(aCategoryID, out Color theColour))
        {
            return Color.Empty;
        }

        return theColour;
    }

    public void SetTyreManufacturerColour(string aTyreID, Color aColour)
    {
        myTyreManufacturerColourDictionary[aTyreID] = aColour;
    }

    public Color GetTyreManufacturerColour(string aTyreID)
    {
        var colour = Color.Empty;
        if (myTyreManufacturerColourDictionary.TryGetValue(aTyreID, out colour))
        {
            return colour;
        }

        return Color.Empty;
    }

    /// <summary>
    /// Returns Color.Empty both for an unknown car and for a car whose category has no colour set.
    /// </summary>
    public Color GetCategoryColourForCar(string aCarId)
    {
        var car = GetCarByID(aCarId);
        return car is not null ? GetCategoryColour(car.CategoryID) : Color.Empty;
    }

    public T GetCarByID(string aCarID)
    {
        if (!_carLookup.TryGetValue(aCarID, out T theCar))
        {
            return null;
        }

        return theCar;
    }

    public Color GetColourForCar(string aCarId)
    {
        var car = GetCarByID(aCarId);
        return car is not null ? car.CarColor : Color.Empty;
    }

    /// <summary>
    /// A known ID is updated whatever the message type, and the result is ItemUpdated only when the
    /// colour or category actually changed. An unknown ID creates a car only for an Add message;
    /// any other message about an unknown car returns NoChange.
    /// </summary>
    public eCarMessageResult HandleCarUIUpdateMessage(CarUIUpdateMessage aMessage)
    {
        if (_carLookup.TryGetValue(aMessage.ItemID, out T existingCar))
        {
            var hasChanges = UpdateBasicCarInfo(aMessage.ItemID, aMessage.CarColor, aMessage.CategoryString);
            if (!hasChanges)
            {
                return eCarMessageResult.NoChange;
            }

            return eCarMessageResult.ItemUpdated;
        }
        else if (aMessage.CarMessageType == CarUIUpdateMessage.MessageType.Add)
        {
            var newCar = _carCreator(aMessage);
            AddCar(newCar);
            return eCarMessageResult.ItemAdded;
        }

        return eCarMessageResult.NoChange;
    }

    public void HandleCategoryUIUpdateMessage(CategoryUIUpdateMessage aMessage)
    {
        SetCategoryColour(aMessage.ItemID, aMessage.CategoryColour);
    }

    /// <summary>
    /// Only category positions are used. Position 1 sets IsClassLeader and any other position
    /// clears it, so a leader dropping to second loses the flag. Messages for unknown cars are
    /// ignored.
    /// </summary>
    public void HandlePositionUIUpdateMessage(PositionUIUpdateMessage positionMessage)
    {
        if (positionMessage.PosType != PositionUIUpdateMessage.PositionType.Category)
        {
            return;
        }
        if (_carLookup.TryGetValue(positionMessage.ItemID, out T existingCar))
        {
            existingCar.IsClassLeader = positionMessage.Position == 1;
        }
    }

    public void HandleResetUIUpdateMessage()
    {
        Reset();
    }
}
