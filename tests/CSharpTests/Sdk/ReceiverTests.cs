/*
 * Tests one simulated receiver of each model through the SDK's receiver objects, then checks
 * receiver discovery in a receiver manager that is built by hand. The first class shares the
 * SimReceivers fixture, reading each receiver's reported data, changing channels within the
 * allowed range and checking the channel-in-use query. It restores the channels it changes so
 * other tests see the same start values. DiscoveryTests skips the manager's constructor, fills its
 * private fields by reflection and calls its private refresh after each change to SIM_RECEIVERS,
 * recording every listener callback as a string.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading.Tasks;
using com.codeminders.hidapi;
using com.garbeno.responsecardsdk.@internal;
using com.garbeno.responsecardsdk.receiver;
using Xunit;

namespace CSharpTests.Sdk
{
    /// <summary>
    /// xUnit does not run test classes of one collection in parallel, and they all get the single
    /// SimReceivers instance, so any change one test makes to a receiver is seen by the tests that
    /// follow.
    /// </summary>
    [Collection("simulated receivers")]
    public class ReceiverTests
    {
        private readonly SimReceivers sim;

        public ReceiverTests(SimReceivers sim)
        {
            this.sim = sim;
        }

        [Fact]
        public void ReceiversReportModelIdFirmwareAndChannel()
        {
            // The expected ids match the serials SimReceivers puts into SIM_RECEIVERS, and the
            // channels 21, 31 and 41 are the start values that ChannelIsSetWithinOneToEightyTwo
            // restores.
            Assert.Equal(new[] { "RRRF-02", "RRRF-03", "RRRF-04" }, new[] { sim.R02.getModel(), sim.R03.getModel(), sim.R04.getModel() });
            Assert.Equal(new[] { "0A0B0C", "0D0E0F10", "11121314" }, new[] { sim.R02.getId(), sim.R03.getId(), sim.R04.getId() });
            Assert.Equal(new[] { "1.0", "0.3.3", "0.4.1" }, new[] { sim.R02.getFirmwareVersion(), sim.R03.getFirmwareVersion(), sim.R04.getFirmwareVersion() });
            Assert.Equal(new[] { 21, 31, 41 }, new[] { sim.R02.getChannel(), sim.R03.getChannel(), sim.R04.getChannel() });
        }

        [Fact]
        public void ChannelIsSetWithinOneToEightyTwo()
        {
            sim.R04.setChannel(82);
            sim.R02.setChannel(5); // below 10 the RRRF-02 command pads to three digits
            // Polls the simulated devices rather than only the SDK objects, so the test passes
            // only once each command has reached its device.
            Sim.Until(() => sim.S04.Channel == 82 && sim.S02.Channel == 5);
            Assert.Equal(82, sim.R04.getChannel());
            sim.R04.setChannel(1);
            Sim.Until(() => sim.S04.Channel == 1);
            // Both out-of-range values are rejected with an exception, and the next assertion
            // shows the channel stays at 1.
            Assert.Throws<java.lang.IllegalArgumentException>(() => sim.R04.setChannel(0));
            Assert.Throws<java.lang.IllegalArgumentException>(() => sim.R04.setChannel(83));
            Assert.Equal(1, sim.R04.getChannel());
            // Puts back the start channels, so tests that run later in any order still see 21, 31
            // and 41.
            sim.R04.setChannel(41);
            sim.R02.setChannel(21);
            Sim.Until(() => sim.S04.Channel == 41 && sim.S02.Channel == 21);
        }

        [Fact]
        public void ChannelInUseWhereTheModelSupportsIt()
        {
            Assert.True(sim.R04.isChannelInUse(31)); // the RRRF-03 sends on 31
            Assert.False(sim.R04.isChannelInUse(70));
            // RRRF-04 is on 41, and neither of the other simulated receivers uses that channel.
            Assert.False(sim.R04.isCurrentChannelInUse());
            Assert.True(sim.R03.isChannelInUseSupported()); // firmware 0.3.3 is the first with the check
            Assert.False(sim.R02.isChannelInUseSupported());
            Assert.Throws<ChannelCheckNotSupportedException>(() => sim.R02.isCurrentChannelInUse());
        }
    }

    /// <summary>Discovery runs in AbstractReceiverManager behind the licence: its refresh is driven by reflection.</summary>
    public class DiscoveryTests : ReceiverListener
    {
        /// <summary>
        /// Events are appended in the order the manager calls the listener, so the assertions below
        /// also check the order of additions and removals.
        /// </summary>
        private readonly List<string> events = new List<string>();

        public void receiverAdded(Receiver r)
        {
            events.Add("added " + r.getModel());
        }

        public void receiverRemoved(Receiver r)
        {
            events.Add("removed " + r.getModel());
        }

        private static void Set(object manager, string field, object value)
        {
            // Writes a private instance field declared on AbstractReceiverManager; if the name
            // matches no field, GetField returns null and the call throws.
            typeof(AbstractReceiverManager).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(manager, value);
        }

        private static void Refresh(object manager, string receivers)
        {
            // SIM_RECEIVERS is set before the call so that the refresh sees exactly the listed
            // simulated devices and compares them with those already attached.
            Environment.SetEnvironmentVariable("SIM_RECEIVERS", receivers);
            typeof(AbstractReceiverManager).GetMethod("refreshAttachedReceivers", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(manager, null);
        }

        [Fact]
        public void ReceiversAreAddedAndRemovedAsTheyComeAndGo()
        {
            // GetUninitializedObject runs no constructor, so every field the refresh and close
            // paths use must be set by hand before the first Refresh.
            ReceiverManager manager = (ReceiverManager)FormatterServices.GetUninitializedObject(typeof(ReceiverManager));
            Set(manager, "timer", new java.util.Timer());
            Set(manager, "attachedReceivers", new java.util.HashMap());
            Set(manager, "receiverUids", new java.util.ArrayList());
            Set(manager, "hidManager", HIDManager.getInstance());
            manager.setReceiverListener(this);

            // Three entries are listed, but only the two model:serial entries produce an event;
            // the plain "hid" entry adds nothing.
            Refresh(manager, "RRRF-02:2A0001,RRRF-04:2A000001,hid");
            Assert.Equal(new[] { "added RRRF-02", "added RRRF-04" }, events);
            Refresh(manager, "RRRF-02:2A0001,RRRF-04:2A000001");
            Assert.Equal(2, events.Count); // attached receivers are not opened again
            // RRRF-02 is gone and RRRF-03 is new; the new receiver is reported before the missing
            // one is removed.
            Refresh(manager, "RRRF-04:2A000001,RRRF-03:2A000002");
            Assert.Equal(new[] { "added RRRF-02", "added RRRF-04", "added RRRF-03", "removed RRRF-02" }, events);
            Assert.Equal(2, manager.getAllReceivers().size());
            Assert.True(manager.isChannelInUseSupported());

            // Close runs on a pool task with a ten-second limit, so a hang fails the test instead
            // of blocking the run.
            Assert.True(Task.Run(() => manager.close()).Wait(10000), "close hangs");
            Assert.False(SimulatedReceiver.Find("2A000001").IsModeOn(0x63)); // closing disables all modes, then locks
            Assert.True(SimulatedReceiver.Find("2A000002").Locked);
            // Clears the variable so the simulated device list set here does not stay in effect
            // for later tests.
            Environment.SetEnvironmentVariable("SIM_RECEIVERS", null);
        }
    }
}
