// Stand-in for the CM11a X10 computer interface, a device that can't be had here. It opens a
// pseudo-terminal and links it at the path it is given (COM1 in the current folder is what
// CM11a.GetSerialPort(1) opens), answers each frame the port writes with its checksum, the OK
// byte 00 with the ready byte 55, and each poll with one queued command. Each line typed on
// standard input, such as "N5 On", queues one.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Threading;

public class CM11aStandIn : IDisposable{
  // The X10 codes in order: a house's code is its letter's place here, unit n has the n-th letter's.
  const string Codes = "MECKOGAINFDLPHBJ";

  [DllImport("libc")] static extern int openpty(out int master, out int slave, IntPtr name, IntPtr termios, IntPtr winsize);
  [DllImport("libc")] static extern IntPtr ptsname(int master);
  [DllImport("libc")] static extern int read(int fd, byte[] buffer, int count);
  [DllImport("libc")] static extern int write(int fd, byte[] buffer, int count);
  [DllImport("libc")] static extern int close(int fd);

  readonly string link;
  readonly int master, slave;
  readonly ConcurrentQueue<byte[]> queued = new ConcurrentQueue<byte[]>();

  /// <summary>Every frame answered so far, in hex, such as "04 66".</summary>
  public readonly ConcurrentQueue<string> Frames = new ConcurrentQueue<string>();

  public CM11aStandIn(string link){
    this.link = link;
    if (openpty(out master, out slave, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero) != 0){
      throw new IOException("No pseudo-terminal");
    }
    File.Delete(link);
    File.CreateSymbolicLink(link, Marshal.PtrToStringAnsi(ptsname(master)));
    new Thread(Answer){ IsBackground = true }.Start();
  }

  /// <summary>Queues a command such as "N5 On", delivered on a later poll.</summary>
  public void Queue(string command){
    Match m = Regex.Match(command.Trim(), "^([A-P])(1[0-6]|[1-9]) (On|Off)$");
    if (!m.Success){
      throw new ArgumentException("Not a command such as N5 On: " + command);
    }
    int house = Codes.IndexOf(m.Groups[1].Value[0]) << 4;
    int unit = Codes.IndexOf((char)('A' + int.Parse(m.Groups[2].Value) - 1));
    int function = m.Groups[3].Value == "On" ? 0x02 : 0x03;
    queued.Enqueue(new byte[]{ 0x03, 0x02, (byte)(house | unit), (byte)(house | function) });
  }

  byte ReadByte(){
    byte[] b = new byte[1];
    if (read(master, b, 1) != 1){
      throw new EndOfStreamException();
    }
    return b[0];
  }

  void Answer(){
    try{
      while (true){
        byte[] frame = { ReadByte() };
        if (frame[0] == 0x04 || frame[0] == 0x06){
          frame = new byte[]{ frame[0], ReadByte() };
        }else if (frame[0] != 0x00){
          if (frame[0] == 0xC3 && queued.TryDequeue(out byte[] reply)){
            write(master, reply, reply.Length);
          }
          continue;
        }
        string hex = BitConverter.ToString(frame).Replace('-', ' ');
        Frames.Enqueue(hex);
        Console.WriteLine(hex);
        write(master, new byte[]{ frame[0] == 0x00 ? (byte)0x55 : (byte)frame.Sum(x => x) }, 1);
      }
    }catch (EndOfStreamException){
      // Every handle on the terminal is closed.
    }
    close(master);
  }

  public void Dispose(){
    File.Delete(link);
    close(slave);
  }

  public static void Main(string[] args){
    using (CM11aStandIn standIn = new CM11aStandIn(args[0])){
      Console.CancelKeyPress += (sender, e) => standIn.Dispose();
      Console.WriteLine("CM11a stand-in at " + args[0] + ": type commands such as N5 On");
      string line;
      while ((line = Console.ReadLine()) != null){
        try{
          standIn.Queue(line);
        }catch (ArgumentException e){
          Console.WriteLine(e.Message);
        }
      }
    }
  }
}
