/*
 * Tests CM11a and X10Command against a pseudo-terminal linked at COM2, which answers each frame
 * and hands queued power-line commands to the port. In each port test the first using creates the
 * link before GetSerialPort(2) opens it, and disposing deletes the link.
 */
using System;
using System.IO.Ports;
using System.Threading.Tasks;
using Jalvenix.org;
using Xunit;

// Each test talks to a CM11a stand-in linked as COM2 in the current folder.
public class CM11aTests{

  [Fact]
  public void SendCommandWritesAddressAndFunctionFramesEachFollowedByOk(){
    using (CM11aStandIn standIn = new CM11aStandIn("COM2"))
    using (SerialPort sp = CM11a.GetSerialPort(2)){
      // J10 sums to 0x103, so its checksum only matches once wrapped to 0x03.
      CM11a.SendCommand(new X10Command("J", 10, "Off"), sp);
      // Frames records only the frames it answered, each header byte with its code and each 00 OK
      // byte, so this is the exact order of the exchange.
      Assert.Equal(new[]{ "04 FF", "00", "06 F3", "00" }, standIn.Frames);
    }
  }

  [Fact]
  public async Task WaitForCommandReturnsTheCommandFromThePowerLine(){
    using (CM11aStandIn standIn = new CM11aStandIn("COM2"))
    using (SerialPort sp = CM11a.GetSerialPort(2)){
      // The command is delivered only when the port sends the poll byte C3.
      standIn.Queue("B12 Off");
      // WaitAsync fails the test after 30 seconds rather than hanging on a blocked read.
      X10Command c = await Task.Run(() => CM11a.WaitForCommand(sp, 50)).WaitAsync(TimeSpan.FromSeconds(30));
      Assert.Equal(("B", 12, "Off"), (c.HouseCode, c.UnitCode, c.Command));
    }
  }

  [Fact]
  public async Task WaitForCommandThrowsOnceThePortIsClosed(){
    using (CM11aStandIn standIn = new CM11aStandIn("COM2"))
    using (SerialPort sp = CM11a.GetSerialPort(2)){
      sp.Close();
      await Assert.ThrowsAsync<InvalidOperationException>(() => Task.Run(() => CM11a.WaitForCommand(sp, 50)).WaitAsync(TimeSpan.FromSeconds(10)));
    }
  }

  [Fact]
  public void GetCommandThrowsWhenNothingIsWaitingAndClearBufferStaysQuiet(){
    using (CM11aStandIn standIn = new CM11aStandIn("COM2"))
    using (SerialPort sp = CM11a.GetSerialPort(2)){
      // Assert.Throws needs exactly Exception, so a subclass such as TimeoutException would fail
      // this test.
      Assert.Throws<Exception>(() => CM11a.GetCommand(sp));
      CM11a.ClearBuffer(sp);
    }
  }

  [Fact]
  public void X10CommandRefusesBadHouseUnitAndCommand(){
    // Cases are lowercase house, house past P, unit outside 1 to 16, and a command other than On
    // or Off.
    Assert.Throws<Exception>(() => new X10Command("a", 1, "On"));
    Assert.Throws<Exception>(() => new X10Command("Q", 1, "On"));
    Assert.Throws<Exception>(() => new X10Command("A", 0, "On"));
    Assert.Throws<Exception>(() => new X10Command("A", 17, "On"));
    Assert.Throws<Exception>(() => new X10Command("A", 1, "Dim"));
  }
}
