/*
 * Each test makes a fresh dispatcher, attaches handlers, fires events through CheckServer and
 * checks what the handlers recorded.
 */
using System.Collections.Generic;
using AlertDispatcherLib;
using Xunit;

// The event provider's rules, through the events of new AlertDispatcher(). With no API paraphrase,
// CheckServer raises DebugLog and then DisconnectedServer.
public class EventProviderTests
{
    [Fact]
    public void HandlerAddedTwiceRunsTwiceAndOneRemoveLeavesOne()
    {
        AlertDispatcher dispatcher = new AlertDispatcher();
        int calls = 0;
        // The handler is kept in a variable so that the very same delegate is added twice and
        // removed once.
        IAlertDispatcherEvents_DebugLogEventHandler handler = message => calls++;
        dispatcher.DebugLog += handler;
        dispatcher.DebugLog += handler;
        dispatcher.CheckServer();
        // Two subscriptions make the single DebugLog run the handler twice; after one remove, the
        // next CheckServer adds one more call: 2 + 1 = 3.
        Assert.Equal(2, calls);

        dispatcher.DebugLog -= handler;
        dispatcher.CheckServer();
        Assert.Equal(3, calls);
    }

    [Fact]
    public void RemovingAHandlerThatWasNeverAddedChangesNothing()
    {
        AlertDispatcher dispatcher = new AlertDispatcher();
        List<string> log = new List<string>();
        // This removes before anything was added, which must not throw.
        dispatcher.DisconnectedServer -= () => log.Add("removed before any add");
        dispatcher.DebugLog += log.Add;
        // A new lambda is a different delegate from log.Add, so nothing is removed and log.Add's
        // one DebugLog entry is the only item.
        dispatcher.DebugLog -= message => log.Add("never added");
        dispatcher.CheckServer();
        Assert.Single(log);
    }

    [Fact]
    public void EachEventReachesOnlyItsOwnHandlers()
    {
        AlertDispatcher dispatcher = new AlertDispatcher();
        List<string> log = new List<string>();
        dispatcher.DebugLog += message => log.Add("DebugLog");
        dispatcher.ConnectedServer += () => log.Add("ConnectedServer");
        dispatcher.DisconnectedServer += () => log.Add("DisconnectedServer");
        dispatcher.MessageUpdate += (id, status, inOut, number, name, text, keyword, error, sent, finished) => log.Add("MessageUpdate");
        dispatcher.CheckServer();
        // While the paraphrase is empty, the stub's inbox poll returns early, so no MessageUpdate
        // can arrive during the test.
        Assert.Equal(new[] { "DebugLog", "DisconnectedServer" }, log);
    }
}
