using System;
using System.IO.Ports;
using Jalvenix.org;

/// <summary>
/// Usage: Example PORT HOUSE UNIT On|Off. Sends the command on COM PORT, then waits for one
/// command to come in from the power line.
/// </summary>
public class Example{
  public static void Main(string[] args){
    SerialPort sp = CM11a.GetSerialPort(int.Parse(args[0]));
    CM11a.ClearBuffer(sp);
    X10Command command = new X10Command(args[1], int.Parse(args[2]), args[3]);
    CM11a.SendCommand(command, sp);
    Console.WriteLine("Sent " + command.HouseCode + command.UnitCode + " " + command.Command);
    X10Command received = CM11a.WaitForCommand(sp);
    Console.WriteLine("Received " + received.HouseCode + received.UnitCode + " " + received.Command);
    CM11a.CloseSerialPort(sp);
  }
}
