/*
 * Column change notification: an event passing a column name, plus a method that raises it.
 */
namespace BrivoVik.WinFormsControls.Scoreboards;

public delegate void NotifyColumnChangedEventEventHandler(string aName);

public interface INotifyColumnChanged
{
    event NotifyColumnChangedEventEventHandler NotifyColumnChangedEvent;

    void RaiseNotifyColumnChangedEvent(string aName);
}
