// Stand-in for the MAUI platform (see Host.cs): runs CardManager in a terminal. The screen is printed after
// each command read from standard input.
using MauiHost;

var host = Host.Start();
Console.WriteLine(Host.Help);
Console.Write(host.Screen());
string line;
while ((line = Console.ReadLine()) != null && line.Trim() != "quit")
{
    Console.Write("\n" + host.Command(line));
}
