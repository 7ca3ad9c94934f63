/*
 * Observable string-keyed pair whose value is saved to and loaded from XML as text. The
 * constructors choose value-to-text and text-to-value delegates by T, covering double, int and
 * string in invariant culture; for any other T both delegates stay null. The setters raise
 * PropertyChanged only on a real change, which lets bound grids refresh edited rows.
 */
using System.ComponentModel;
using System.Globalization;
using System.Xml;

using BeldeVel.Core.NETStandard.Helpers;

namespace BrivoVik.WinFormsControls;

public class KeyValuePair<T> : ISaveableToXML, INotifyPropertyChanged
{
    private string                              myKey;
    private T                                   myValue;
    private Func<string>                        _valueToString;
    private Func<string, T>                     _parseValueString;

    public event PropertyChangedEventHandler PropertyChanged;

    public string Key
    {
        get => myKey;
        set
        {
            // Ordinal comparison means that a change in letter case alone still counts and raises
            // the event.
            if (string.Equals(myKey, value, StringComparison.Ordinal))
            {
                return;
            }

            myKey = value;
            OnPropertyChanged(new PropertyChangedEventArgs(nameof(Key)));
        }
    }

    public T Value
    {
        get => myValue;
        set
        {
            // object.Equals compares boxed numbers by value, so setting 1.0 over 1.0 raises
            // nothing.
            if (Equals(myValue, value))
            {
                return;
            }

            myValue = value;
            OnPropertyChanged(new PropertyChangedEventArgs(nameof(Value)));
        }
    }

    public KeyValuePair()
    {
        Key = "";

        // For double and int the default already equals the field, so the setter returns silently;
        // string gets an empty string instead of null.
        if (typeof(T) == typeof(double))
        {
            Value = default;
        }
        else if (typeof(T) == typeof(int))
        {
            Value = default;
        }
        else if (typeof(T) == typeof(string))
        {
            Value = (T)(object)"";
        }

        SetFuncs();
    }

    public KeyValuePair(string aKey, T aValue)
    {
        Key = aKey;
        Value = aValue;
        SetFuncs();
    }

    private void SetFuncs()
    {
        if (typeof(T) == typeof(double))
        {
            // Invariant culture keeps the XML text the same on every machine; e.g. 1.5 is always
            // written and read as "1.5", never "1,5".
            _valueToString = () => ((double)(object)Value).ToString(CultureInfo.InvariantCulture);
            _parseValueString = x => (T)(object)double.Parse(x, CultureInfo.InvariantCulture);
        }
        else if (typeof(T) == typeof(int))
        {
            _valueToString = () => ((int)(object)Value).ToString(CultureInfo.InvariantCulture);
            _parseValueString = x => (T)(object)int.Parse(x, CultureInfo.InvariantCulture);
        }
        else if (typeof(T) == typeof(string))
        {
            _valueToString = () => (string)(object)Value;
            _parseValueString = x => (T)(object)x;
        }
    }

    public void SaveToXML(XmlElement anElement)
    {
        XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "Key", Key, anElement);
        XMLHelperFunctions.WriteToXML(anElement.OwnerDocument, "Value", _valueToString(), anElement);
    }

    public void LoadFromXML(XmlElement anElement)
    {
        // Unknown child names are skipped and absent ones leave the current value; malformed
        // number text makes Parse throw FormatException.
        foreach (XmlElement node in anElement.ChildNodes)
        {
            switch (node.Name)
            {
                case "Key":
                    Key = node.InnerText;
                    break;

                case "Value":
                    Value = _parseValueString(node.InnerText);
                    break;
            }
        }
    }

    /// <summary>
    ///     Creates a shallow copy of this keyvaluepair
    /// </summary>
    /// <returns></returns>
    public KeyValuePair<T> Clone() => new KeyValuePair<T>(Key, Value);

    protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }
}
