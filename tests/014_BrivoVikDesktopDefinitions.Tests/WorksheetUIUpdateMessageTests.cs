/*
 * Checks what Clone keeps of the two kinds of worksheet message. Built with a target and a
 * worksheet list, the message is a list-of-worksheets reply for item "All"; built with a sender
 * only, it is a request with an empty target and no list.
 */
using BrivoVik.Desktop.Definitions.Worksheet;
using Xunit;
using static BrivoVik.Desktop.Definitions.Worksheet.WorksheetUIUpdateMessage;

namespace BrivoVik.Desktop.Definitions.Tests;

public class WorksheetUIUpdateMessageTests
{
    [Fact]
    public void ReplyClonesIntoAReplyForTheSameTargetWithTheSameWorksheets()
    {
        var target = Guid.NewGuid();
        var worksheets = new List<IWorksheetControl>();

        var clone = (WorksheetUIUpdateMessage)new WorksheetUIUpdateMessage(target, worksheets).Clone();

        Assert.Equal(WorksheetMessageType.ListOfWorksheets, clone.MessageType);
        Assert.Equal(target, clone.TargetControlID);
        // Assert.Same requires the clone to share the original list rather than hold a copy.
        Assert.Same(worksheets, clone.WorksheetControls);
        Assert.Equal("All", clone.ItemID);
    }

    [Fact]
    public void RequestGoesToNoTargetAndStaysARequestWhenCloned()
    {
        var sender = Guid.NewGuid();

        var clone = (WorksheetUIUpdateMessage)new WorksheetUIUpdateMessage(sender).Clone();

        Assert.Equal(WorksheetMessageType.Request, clone.MessageType);
        Assert.Equal(Guid.Empty, clone.TargetControlID);
        Assert.Equal(sender, clone.SenderID);
        Assert.Null(clone.WorksheetControls);
    }
}
