// Prints two of 004's error texts, looked up by their codes.
using System;

class Program
{
    static void Main()
    {
        Console.WriteLine("A2000: " + Resources.ErrorMessages.A2000);
        Console.WriteLine("D4402: " + Resources.ErrorMessages.D4402);
    }
}
