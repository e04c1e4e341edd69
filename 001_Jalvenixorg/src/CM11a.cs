/*
 * Talks to an X10 serial interface over a SerialPort in both directions. SendCommand turns an
 * X10Command into two two-byte frames, one for the address and one for the function. Send writes
 * each frame and retries until the interface echoes its checksum, then SendOK confirms it.
 * Receiving runs GetBuffer and then TranslateCommand: GetBuffer writes a poll byte and keeps the
 * last two waiting bytes, and TranslateCommand decodes them with the same nibble tables the
 * encoders use. Ports come open from GetSerialPort and the caller closes them with
 * CloseSerialPort.
 */
using System;
using System.IO.Ports;

namespace Jalvenix.org{
 public class CM11a{
	
  /// <summary>
  /// Drains whatever is buffered by running a full decode and ignoring both its result and any
  /// exception, serial timeouts included.
  /// </summary>
  public static void ClearBuffer(SerialPort sp){ 
	try{
	    GetCommand(sp);
	}catch{ }
	}
	
  public static X10Command GetCommand(SerialPort sp){
    return TranslateCommand(GetBuffer(sp));
  }

  /// <summary>
  /// Same as the two-argument overload, with a 1000 ms pause between polls.
  /// </summary>
  public static X10Command WaitForCommand(SerialPort sp){
    return WaitForCommand(sp, 1000);
  }
  
  /// <summary>
  /// Blocks until a command decodes. The library's own Exception counts as "no command yet"; serial
  /// port errors go to the caller.
  /// </summary>
  public static X10Command WaitForCommand(SerialPort sp, int msRefreshInterval){
    X10Command incomingCommand = null;

    // There is no overall time limit. A port that never delivers a decodable pair keeps this loop
    // polling, and each pass writes another poll byte through GetBuffer.
    while (true){
      try{
        incomingCommand = TranslateCommand(GetBuffer(sp));
      }catch(Exception e) when (e.GetType() == typeof(Exception)){
        // Exceptions just mean we didn't translate the buffer
      }
      if(incomingCommand!=null){
	break;
      }else{
	System.Threading.Thread.Sleep(msRefreshInterval);
      }
    }
    return incomingCommand;
  }

  
  /// <summary>
  /// Writes the byte 0xC3. Only when at least four bytes are already waiting does it drain all of
  /// them and return just the last two, so anything earlier is dropped; with six bytes waiting,
  /// indexes 4 and 5 come back. Fewer than four throws a plain Exception, which WaitForCommand
  /// treats as nothing received yet.
  /// </summary>
  private static byte[] GetBuffer(SerialPort sp){
    byte[] buffer = new byte[1];
    buffer[0] = 0xC3;
    sp.Write(buffer, 0, 1);
    if (sp.BytesToRead >= 4){
        int x = sp.BytesToRead;
        byte[] newBuffer = new byte[x];
        sp.Read(newBuffer, 0, x);
        byte[] returnBuffer = new byte[2];
        returnBuffer[0] = newBuffer[x-2];
        returnBuffer[1] = newBuffer[x-1];
        return returnBuffer;
    }
    throw new Exception("No complete commands have been received");
  }

  /// <summary>
  /// Encodes a command as four bytes: 0x04, then house nibble high with unit nibble low, then 0x06,
  /// then house nibble high with function nibble low. For house A, unit 1, On, the house is 0x06,
  /// the unit 0x06 and the function 0x2, giving 0x04, 0x66, 0x06, 0x62.
  /// </summary>
  private static byte[] CreateCommand(X10Command command){
    int deviceCodeInt = 0;
    int houseCodeInt = 0;
    int commandInt = 0;

    switch (command.UnitCode){
    	case 1: 
	    deviceCodeInt = 0x06;
	    break;
	case 2:
            deviceCodeInt = 0x0E;
	    break;
	case 3:
            deviceCodeInt = 0x02;
	    break;
	case 4:
            deviceCodeInt = 0x0A;
	    break;
	case 5:
            deviceCodeInt = 0x01;
	    break;
	case 6:
            deviceCodeInt = 0x09;
	    break;
	case 7:
            deviceCodeInt = 0x05;
	    break;
	case 8:
            deviceCodeInt = 0x0D;
	    break;
	case 9:
            deviceCodeInt = 0x07;
	    break;
	case 10:
            deviceCodeInt = 0x0F;
	    break;
	case 11:
            deviceCodeInt = 0x03;
	    break;
	case 12:
            deviceCodeInt = 0x0B;
	    break;
	case 13:
            deviceCodeInt = 0x00;
	    break;
	case 14:
            deviceCodeInt = 0x08;
	    break;
	case 15:
            deviceCodeInt = 0x04;
	    break;
	case 16:
            deviceCodeInt = 0x0C;
	    break;
	default:
	    throw new Exception("Invalid command");
	       	  
                  }
	   
	   
      // House letters A to P use the same sixteen nibble values, in the same order, as unit
      // numbers 1 to 16, so A and unit 1 both give 0x06.
      switch(command.HouseCode){
      	case "A": houseCodeInt = 0x06;
      	  break;
      	case "B": houseCodeInt = 0x0E;
      	  break;
      	case "C": houseCodeInt = 0x02;
      	  break;
      	case "D": houseCodeInt = 0x0A;
      	  break;
      	case "E": houseCodeInt = 0x01;
      	  break;
      	case "F": houseCodeInt = 0x09;
      	  break;
      	case "G": houseCodeInt = 0x05;
      	  break;
      	case "H": houseCodeInt = 0x0D;
      	  break;
      	case "I": houseCodeInt = 0x07;
      	  break;
      	case "J": houseCodeInt = 0x0F;
      	  break;
      	case "K": houseCodeInt = 0x03;
      	  break;
      	case "L": houseCodeInt = 0x0B;
      	  break;
      	case "M": houseCodeInt = 0x00;
      	  break;
      	case "N": houseCodeInt = 0x08;
      	  break;
      	case "O": houseCodeInt = 0x04;
      	  break;
      	case "P": houseCodeInt = 0x0C;
      	  break;
      	default: 
      	  throw new Exception("Invalid house code");
      	  
      }
      switch (command.Command){
      	case "On": commandInt = 0x2;
      	  break;
      	case "Off": commandInt = 0x3;
      	  break;
      	default:
      	  throw new Exception("Unsupported command");
      	  
      }
      byte[] returnVal = new byte[4];
      returnVal[0] = 0x4;
      returnVal[1] = Convert.ToByte( (houseCodeInt << 4) | deviceCodeInt);
      returnVal[2] = 0x6;
      returnVal[3] = Convert.ToByte( (houseCodeInt << 4) | commandInt);
      return returnVal;
    }

    /// <summary>
    /// Expects the two bytes from GetBuffer. The high nibble of each byte is the house, the low
    /// nibble of the first is the unit and the low nibble of the second is the function. For 0x66
    /// then 0x62, house 0x6 gives A, unit 0x6 gives 1 and function 0x2 gives On. Each table here is
    /// the inverse of the one in CreateCommand.
    /// </summary>
    private static X10Command TranslateCommand(byte[] bytes){
      	//Extract the parts
      	 int deviceCodeInt;
	 int commandInt;
	 
      	 int houseCodeInt = (bytes[0] >> 4) & 0x0F;
   	 // Both bytes must carry the same house nibble; 0x66 followed by 0x72 is rejected before any
   	 // table lookup.
   	 if (houseCodeInt != ((bytes[1] >> 4) & 0x0F))
   	 {
		throw new Exception("Command is garbled, house codes do not match");
   	 }
      	 string houseCode = "";
      	     	
      	 deviceCodeInt = bytes[0] & 0x0F;
     	 int unitCode = 0;
      	 switch (deviceCodeInt)
      	 {
	    case 0x06: unitCode = 1;
      	            break;
      	    case 0x0E: unitCode = 2;
      	            break;
      	    case 0x02: unitCode = 3;
      	            break;
      	    case 0x0A: unitCode = 4;
      	            break;
      	    case 0x01: unitCode = 5;
      	            break;
      	    case 0x09: unitCode = 6;
      	            break;
            case 0x05: unitCode = 7;
      	            break;
      	    case 0x0D: unitCode = 8;
      	            break;
      	    case 0x07: unitCode = 9;
      	            break;
      	    case 0x0F: unitCode = 10;
      	            break;
      	    case 0x03: unitCode = 11;
      	            break;
      	    case 0x0B: unitCode = 12;
      	            break;
      	    case 0x00: unitCode = 13;
      	            break;
      	    case 0x08: unitCode = 14;
      	            break;
      	    case 0x04: unitCode = 15;
      	            break;
      	    case 0x0C: unitCode = 16;
      	            break;
      	    default:
            	        throw new Exception("Command is garbled, unit code invalid: " + deviceCodeInt.ToString());
        }
     
        switch (houseCodeInt)
        {
            case 0x06: houseCode = "A";
                      break;
            case 0x0E: houseCode = "B";
                      break;
            case 0x02: houseCode = "C";
                      break;
            case 0x0A: houseCode = "D";
                      break;
            case 0x01: houseCode = "E";
                      break;
            case 0x09: houseCode = "F";
                      break;
            case 0x05: houseCode = "G";
                      break;
            case 0x0D: houseCode = "H";
                      break;
            case 0x07: houseCode = "I";
                      break;
            case 0x0F: houseCode = "J";
                      break;
            case 0x03: houseCode = "K";
                      break;
            case 0x0B: houseCode = "L";
                      break;
            case 0x00: houseCode = "M";
                      break;
            case 0x08: houseCode = "N";
                      break;
            case 0x04: houseCode = "O";
                      break;
            case 0x0C: houseCode = "P";
                      break;
            default:
                        throw new Exception("Command is garbled, house code invalid: " + houseCodeInt.ToString());
        }
        
	// Only function nibbles 0x2 and 0x3 decode. Any other function throws a plain Exception even
	// with a valid house and unit, and WaitForCommand treats that as no command.
	commandInt = bytes[1] & 0x0F;
	string command = "";
	switch (commandInt)	
	{
	      case 0x02:
		      command = "On";
	              break;
	      case 0x03:
		      command = "Off";
	              break;
	      default:
		      throw new Exception("Command code is not supported: " + commandInt.ToString());
	 }
	 
	return new X10Command(houseCode, unitCode, command);
    }
    
    /// <summary>
    /// Writes the first count bytes and expects the interface to answer with one byte equal to
    /// Checksum(buffer), making up to five writes in all. Checksum sums the whole array rather than
    /// just count bytes; every caller here passes the full two-byte buffer.
    /// </summary>
    private static void Send(byte[] buffer, int count, SerialPort sp){
    int MaxRetries = 5;
    // A closed port fails at once, before any write.
    if (!sp.IsOpen){
    	throw new Exception("Serial port not working");
    }
    int i = 0;
    int recChecksum = 0;
     do{
      	// Clearing stale input first makes the next byte read the reply to this write. ReadByte
      	// throws TimeoutException after the port's ReadTimeout, 1500 ms from GetSerialPort, and
      	// that ends the retries.
      	sp.DiscardInBuffer();
      	sp.Write(buffer, 0, count);
      	recChecksum = sp.ReadByte();
      	// A 0x5A reply never equals the checksum being compared. After writing 0xC3 the loop
      	// resends the frame, unless this was the fifth attempt.
      	if(0x5A == recChecksum){
      		byte[] poll = new byte[1];
      		poll[0] = 0xC3;
      		sp.Write(poll, 0, 1);
        }
        i++;
    	} while( (Checksum(buffer) != recChecksum) && (MaxRetries > i));

      	// After five mismatched replies the frame counts as failed.
      	if(Checksum(buffer) != recChecksum)
	 {
		throw new ApplicationException("Too Many Retries");
      	}
     }
    
    //simple checksum
    private static int Checksum(byte[] buffer){
    // Accumulates in a byte, so the sum wraps modulo 256: 0x04 + 0x66 gives 0x6A, and 0x06 + 0xFE
    // gives 0x04.
    byte checksum = 0;
   
    for(int x=0; x < buffer.Length; x++){
    	checksum += buffer[x];
    }
    return (checksum & 0xff);
    }
    
    /// <summary>
    /// Sends the address frame and then the function frame, each checked by Send and then confirmed
    /// by SendOK. House A, unit 1, On gives 0x04, 0x66 (checksum 0x6A), then 0x06, 0x62 (checksum
    /// 0x68). The X10Command setters already restrict the values, so the lookups and the On/Off
    /// switch always match a case.
    /// </summary>
    public static void SendCommand(X10Command command, SerialPort sp){
    int count = 0;
    byte[] buffer = new byte[2];
    
    int deviceCodeInt = GetCM11aDeviceCode(command.UnitCode);

    int houseCodeInt = GetCM11aHouseCode(command.HouseCode);

    int commandInt = 0;
    switch (command.Command){
    	case "On":
    	commandInt = 0x02;
    	break;
    	
    	case "Off":
    	commandInt = 0x03;
    	break;
    }
     
    
    buffer[0] = 0x04;
    // GetCM11aHouseCode returns the house nibble already in the high half, so OR with the unit
    // nibble forms the address byte: 0x60 | 0x06 = 0x66.
    buffer[1] = ( Convert.ToByte(houseCodeInt | deviceCodeInt));
    Send(buffer, 2, sp);
    //send OK signal
    SendOK(sp);

    
    // count is 0 here, so the first byte is 0x06.
    buffer[0] = Convert.ToByte(count | 0x06);
    buffer[1] = ( Convert.ToByte(houseCodeInt | commandInt));
    Send(buffer, 2, sp);
    //send OK signal
    SendOK(sp);
    }

   
    
    /// <summary>
    /// The interface answers the OK byte 0x00 with its ready byte 0x55.
    /// </summary>
    private static void SendOK(SerialPort sp){
    byte[] okSignal = {0x00};
    sp.Write(okSignal, 0, 1);
    if(0x55 != sp.ReadByte()){
    	throw new ApplicationException("Interface not ready");
    }
    }

	/// <summary>
	/// Returns the house nibble already shifted into the high half of the byte, matching the values
	/// CreateCommand shifts by four; A gives 0x60 and P gives 0xC0.
	/// </summary>
	private static int GetCM11aHouseCode(string houseCode){
	    switch(houseCode){
	      	case "A": return 0x60;
	      	case "B": return 0xE0;
	      	case "C": return 0x20;
	      	case "D": return 0xA0;
	      	case "E": return 0x10;
	      	case "F": return 0x90;
	      	case "G": return 0x50;
	      	case "H": return 0xD0;
	      	case "I": return 0x70;
	      	case "J": return 0xF0;
	      	case "K": return 0x30;
	      	case "L": return 0xB0;
	      	case "M": return 0x00;
	      	case "N": return 0x80;
	      	case "O": return 0x40;
	      	case "P": return 0xC0;
	      	default: 
	      	  throw new Exception("Invalid house code");
	      	  
      }
	}
	
	/// <summary>
	/// Same unit table as CreateCommand, but out-of-range numbers throw ApplicationException
	/// instead of a plain Exception.
	/// </summary>
	private static int GetCM11aDeviceCode(int deviceCode){
	    switch (deviceCode){
    	case 1: 
	    return 0x06;
	    
	case 2:
		return 0x0E;
	    
	case 3:
		return 0x02;
	    
	case 4:
		return 0x0A;
	    
	case 5:
		return 0x01;
	    
	case 6:
		return 0x09;
	    
	case 7:
		return 0x05;
	    
	case 8:
		return 0x0D;
	    
	case 9:
		return 0x07;
	    
	case 10:
		return 0x0F;
	    
	case 11:
		return 0x03;
	    
	case 12:
		return 0x0B;
	    
	case 13:
		return 0x00;
	    
	case 14:
		return 0x08;
	    
	case 15:
		return 0x04;
	    
	case 16:
		return 0x0C;
	    
	default:
		throw new ApplicationException("Device Code out of range");
	
            }		
		
	}
	
      
      /// <summary>
      /// Opens "COM" plus the number, so 3 gives COM3, at 4800 baud with 8 data bits, no parity and
      /// one stop bit. Both buffers are emptied so earlier traffic is not read as a reply. The port
      /// is returned open and the caller owns it until CloseSerialPort.
      /// </summary>
      public static SerialPort GetSerialPort(int portNumber)
      {
	SerialPort port = new SerialPort("COM" + portNumber.ToString(), 4800, Parity.None, 8, StopBits.One);
	port.ReadTimeout = 1500;
	port.Open();
	port.DiscardInBuffer();
	port.DiscardOutBuffer();
	return port;
      }		
         
      public static void CloseSerialPort(SerialPort sp){
	sp.Close();
      }
  }
  
  /// <summary>
  /// Holds one command as house letter, unit number and action, each checked on assignment, so an
  /// instance never carries a value outside A to P, 1 to 16 or On/Off.
  /// </summary>
  public class X10Command{
     
      private string houseCode;
      private int unitCode;
      private string command;
     
      
      /// <summary>
      /// Assigns through the property setters, so invalid input throws during construction and no
      /// object is returned.
      /// </summary>
      public X10Command(string newHouseCode, int newUnitCode, string newCommand){
      	HouseCode = newHouseCode;
      	UnitCode = newUnitCode; 
      	Command = newCommand; 
      	}
     
     
       public string HouseCode{
       	get{ return houseCode;}
      	// The comparison is exact and case-sensitive, so "a", " A" and null all throw.
      	set{ if( value == "A" || 
      	        value == "B" ||
      	        value == "C" ||
      	        value == "D" ||
      	        value == "E" ||
      	        value == "F" ||
      	        value == "G" ||
      	        value == "H" ||
      	        value == "I" ||
      	        value == "J" ||
      	        value == "K" ||
      	        value == "L" ||
      	        value == "M" ||
      	        value == "N" ||
      	        value == "O" ||
      	        value == "P"    ) {houseCode = value;} else { throw new Exception("Invalid house code");}
      	        }
      }
      
       public string Command {
       	get{ return command;}
      	// Only the exact strings "On" and "Off" are kept; "on" or "OFF" throw.
      	set{ if( value == "On" ||
      	        value == "Off" ) {command = value;} else { throw new Exception("Invalid command");}
      	        }
      }
      
      public int UnitCode {
      	get{ return unitCode;}
      	// Accepts 1 through 16 inclusive; 0 and 17 throw.
      	set{ if( value >= 1 && value <= 16){unitCode = value;} else { throw new Exception("Invalid unit code");}}
      }
    }
}
