// Example: ClaimsMod loaded on a Kiln server (the stand-in under stubs/Kiln), played from standard input.
// Lines: join NAME STEAMID X Y Z [admin] | move NAME X Y Z | say NAME TEXT | try NAME ACTION
using System.Globalization;
using Claims;
using Kiln;

if (args.Length != 1)
{
    Console.Error.WriteLine("usage: ClaimsServer DATA_DIR < lines");
    return 2;
}
var server = new KilnServer(Console.WriteLine);
var mod = new ClaimsMod();
server.Load(mod, args[0]);
Player Named(string name) => server.FindPlayer(name) ?? throw new ArgumentException($"no player named {name}");
WorldPosition At(string[] w, int i) => new(double.Parse(w[i], CultureInfo.InvariantCulture),
    double.Parse(w[i + 1], CultureInfo.InvariantCulture), double.Parse(w[i + 2], CultureInfo.InvariantCulture));
while (Console.ReadLine() is { } line)
{
    var w = line.Split(' ', StringSplitOptions.RemoveEmptyEntries);
    try
    {
        switch (w.FirstOrDefault())
        {
            case null: break;
            case "join": server.Join(w[1], ulong.Parse(w[2], CultureInfo.InvariantCulture), At(w, 3), w.Length > 6 && w[6] == "admin"); break;
            case "move": Named(w[1]).Position = At(w, 2); break;
            case "say": server.Say(Named(w[1]), string.Join(' ', w[2..])); break;
            case "try": Console.WriteLine($"{w[1]} {(server.Try(Named(w[1]), w[2]) ? "may" : "may not")} {w[2]}"); break;
            default: throw new ArgumentException("unknown line");
        }
    }
    catch (Exception ex) when (ex is ArgumentException or FormatException or IndexOutOfRangeException)
    {
        Console.Error.WriteLine($"'{line}': {ex.Message}");
    }
}
server.Unload(mod);
return 0;
