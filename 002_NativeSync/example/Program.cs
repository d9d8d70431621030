// Reads native wait results, 32-bit unsigned values, as WaitObjectReturnValue and prints their names.
using System;
using NativeSync;

foreach (uint native in new uint[] { 0, 258, 4294967295 })
{
    Console.WriteLine($"{native}: {(WaitObjectReturnValue)native}");
}
