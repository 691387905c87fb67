// Stands in for the phone: reads one command a line from standard input and prints the screen after
// each; what the app itself writes to the console goes to standard error, as to a phone's log.
using System;

namespace StandIn
{
    static class Program
    {
        static void Main()
        {
            var screen = Console.Out;
            Console.SetOut(Console.Error);
            using var device = new Device();
            screen.WriteLine(device.Start());
            string line;
            while ((line = Console.ReadLine()) != null)
            {
                var shown = device.Run(line);
                if (!device.Running) break;
                screen.WriteLine(shown);
                screen.Flush();
            }
        }
    }
}
