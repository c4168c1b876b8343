// Stand-in for the Kiln mod host, which can't be had here. It holds only what ClaimsMod calls, and
// KilnServer plainly does the host's part: it loads mods, keeps players, runs chat commands, holds
// protection zones and refuses what they deny, then reports each try to the mods' subscribers.
using System.Globalization;
using System.Reflection;

namespace Kiln;

public sealed class KilnServer
{
    private readonly Action<string> _output;
    private readonly List<Player> _players = new();
    private readonly Dictionary<string, (Action<CommandContext> Run, string Usage)> _commands = new(StringComparer.OrdinalIgnoreCase);
    private readonly List<(Mod Mod, MethodInfo Method, Type Event, bool ReceiveCanceled)> _subscribers = new();

    public KilnServer(Action<string> output)
    {
        _output = output;
        Gameplay = new GameplayService(this);
        Players = new PlayerService(this);
    }

    /// <summary>A build of the host may come without these.</summary>
    public bool GameplayAvailable { get; set; } = true;
    public bool ChatAvailable { get; set; } = true;
    public GameplayService Gameplay { get; }
    public PlayerService Players { get; }

    internal void Print(string line) => _output(line);

    public void Load(Mod mod, string dataDirectory)
    {
        mod.Context = new ModContext(dataDirectory);
        mod.Log = new ModLog(this);
        mod.Chat = new ChatService(this);
        mod.Commands = new CommandService(this);
        mod.Kiln = this;
        foreach (var method in mod.GetType().GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic))
            if (method.GetCustomAttribute<SubscribeAttribute>() is { } subscribe && method.GetParameters() is [var e])
                _subscribers.Add((mod, method, e.ParameterType, subscribe.ReceiveCanceled));
        mod.OnLoad();
    }

    public void Unload(Mod mod)
    {
        mod.OnUnload();
        _subscribers.RemoveAll(s => s.Mod == mod);
    }

    public Player Join(string name, ulong steamId, WorldPosition position, bool isAdmin)
    {
        var player = new Player(new EntityId((uint)_players.Count + 1, true), name, steamId, isAdmin) { Position = position, Online = true };
        _players.Add(player);
        return player;
    }

    public void Leave(Player player) => player.Online = false;

    /// <summary>Everyone who has joined, online or not, newest first.</summary>
    public Player? FindPlayer(string name) =>
        _players.LastOrDefault(p => p.Name.Equals(name, StringComparison.OrdinalIgnoreCase));

    internal IEnumerable<Player> Online => _players.Where(p => p.Online);

    /// <summary>A chat line; one starting with / runs a command. A null player is the server console.</summary>
    public void Say(Player? from, string line)
    {
        var source = new CommandSource(from);
        if (!line.StartsWith('/'))
        {
            Print($"<{source.Name}> {line}");
            return;
        }
        var words = line[1..].Split(' ', StringSplitOptions.RemoveEmptyEntries);
        void Reply(string message) => Print($"[to {source.Name}] {message}");
        if (words.Length == 0 || !_commands.TryGetValue(words[0], out var command))
        {
            Reply($"unknown command: {line}");
            return;
        }
        try { command.Run(new CommandContext(this, source, words[1..], command.Usage, Reply)); }
        catch (CommandException ex) { Reply(ex.Message); }
    }

    internal CommandRegistration Register(string name, Action<CommandContext> run, string usage)
    {
        _commands[name] = (run, usage);
        return new CommandRegistration(() => _commands.Remove(name));
    }

    /// <summary>
    /// The player tries build, place, terraform, break, interact, loot or craft where they stand; a
    /// zone that denies it refuses it. Every mod's subscribers for the event then hear of it.
    /// Returns whether it was allowed.
    /// </summary>
    public bool Try(Player player, string action)
    {
        (GameplayEvent Event, GameplayActions Denied) tried = action switch
        {
            "build" => (new BuildEvent { Player = player.Entity, Kind = BuildKind.Build }, GameplayActions.Build),
            "place" => (new BuildEvent { Player = player.Entity, Kind = BuildKind.Place }, GameplayActions.Build),
            "terraform" => (new BuildEvent { Player = player.Entity, Kind = BuildKind.Terraform }, GameplayActions.Terraform),
            "break" => (new BuildEvent { Player = player.Entity, Kind = BuildKind.Break }, GameplayActions.Break),
            "interact" => (new InteractEvent { Guest = player.Entity }, GameplayActions.Interact),
            "loot" => (new LootEvent { Guest = player.Entity }, GameplayActions.Loot),
            "craft" => (new CraftEvent { Operator = player.Entity }, GameplayActions.Craft),
            _ => throw new ArgumentException($"unknown action '{action}'"),
        };
        var e = tried.Event;
        e.DeniedByZone = Gameplay.ZoneDenying(player, tried.Denied);
        e.Canceled = e.DeniedByZone != 0;
        if (e is BuildEvent build && e.Canceled) build.Outcome = BuildOutcome.DeniedProtected;
        foreach (var s in _subscribers.ToList())
            if (s.Event == e.GetType() && (!e.Canceled || s.ReceiveCanceled))
                s.Method.Invoke(s.Mod, [e]);
        return !e.Canceled;
    }
}

public abstract class Mod
{
    public ModContext Context { get; internal set; } = null!;
    public ModLog Log { get; internal set; } = null!;
    public ChatService Chat { get; internal set; } = null!;
    public CommandService Commands { get; internal set; } = null!;
    public KilnServer Kiln { get; internal set; } = null!;

    public virtual void OnLoad() { }
    public virtual void OnUnload() { }
}

public sealed record ModContext(string DataDirectory);

public sealed class ModLog(KilnServer server)
{
    public void Info(string message) => server.Print($"[info] {message}");
    public void Warn(string message) => server.Print($"[warn] {message}");
    public void Error(string message) => server.Print($"[error] {message}");
}

public sealed class ChatService(KilnServer server)
{
    public bool Available => server.ChatAvailable;

    /// <summary>Throws InvalidOperationException when the player is not online.</summary>
    public void Tell(EntityId player, string message) =>
        server.Print($"[to {(server.Players.Find(player) ?? throw new InvalidOperationException($"{player} is not online")).Name}] {message}");
}

public sealed class CommandService(KilnServer server)
{
    public CommandRegistration Register(string name, Action<CommandContext> handler, string usage, string description) =>
        server.Register(name, handler, usage);
}

public sealed class CommandRegistration(Action remove) : IDisposable
{
    public void Dispose() => remove();
}

public sealed class CommandException(string message) : Exception(message);

public sealed class CommandSource(Player? player)
{
    public Player? Player => player;
    public bool IsPlayer => player != null;
    /// <summary>The server console is an admin.</summary>
    public bool IsAdmin => player?.IsAdmin ?? true;
    public ulong SteamId => player?.SteamId ?? 0;
    public string Name => player?.Name ?? "console";
}

public sealed class CommandContext(KilnServer server, CommandSource source, IReadOnlyList<string> args, string usage, Action<string> reply)
{
    public CommandSource Source => source;
    public IReadOnlyList<string> Args => args;

    public string Arg(int index) => index < args.Count ? args[index] : throw new CommandException($"usage: {usage}");
    public string ArgOrDefault(int index, string fallback) => index < args.Count ? args[index] : fallback;

    public double Double(int index) =>
        double.TryParse(Arg(index), NumberStyles.Float, CultureInfo.InvariantCulture, out var value)
            ? value : throw new CommandException($"'{Arg(index)}' is not a number");

    /// <summary>A player who has joined, online or not.</summary>
    public Player Player(int index) =>
        server.FindPlayer(Arg(index)) ?? throw new CommandException($"no player named '{Arg(index)}'");

    public void Reply(string message) => reply(message);
}

public sealed class PlayerService(KilnServer server)
{
    public WorldPosition? PositionOf(Player player) => player.Online ? player.Position : null;
    public Player? Find(EntityId entity) => server.Online.FirstOrDefault(p => p.Entity == entity);
}

public sealed class Player(EntityId entity, string name, ulong steamId, bool isAdmin)
{
    public EntityId Entity => entity;
    public string Name => name;
    /// <summary>0 when unknown.</summary>
    public ulong SteamId => steamId;
    public bool IsAdmin => isAdmin;
    public WorldPosition Position { get; set; }
    public bool Online { get; set; }
}

public readonly record struct EntityId(uint Value, bool IsPlayer)
{
    public override string ToString() => $"{(IsPlayer ? "player" : "entity")} {Value}";
}

public readonly record struct WorldPosition(double X, double Y, double Z)
{
    public override string ToString() => $"({X:F0}, {Y:F0}, {Z:F0})";
}

public sealed class GameplayService(KilnServer server)
{
    private readonly Dictionary<uint, ProtectionZone> _zones = new();
    private uint _lastId;
    private bool _enabled;

    public bool Available => server.GameplayAvailable;

    public void Enable() => _enabled = true;

    /// <summary>Holds the zone until the handle is disposed.</summary>
    public ZoneHandle Protect(ProtectionZone zone)
    {
        if (!_enabled) throw new InvalidOperationException("kiln.gameplay is not enabled");
        if (!(zone.Radius > 0)) throw new ArgumentException($"radius {zone.Radius} is not above 0");
        var id = ++_lastId;
        _zones[id] = zone;
        return new ZoneHandle(id, () => _zones.Remove(id));
    }

    /// <summary>The id of a zone that holds the player's spot and denies them the action, or 0.</summary>
    internal uint ZoneDenying(Player player, GameplayActions action) =>
        _zones.FirstOrDefault(z => z.Value.Deny.HasFlag(action) && z.Value.Holds(player.Position) &&
            !z.Value.AllowedSteamIds.Contains(player.SteamId) && !(z.Value.AllowAdmins && player.IsAdmin)).Key;
}

public sealed class ZoneHandle(uint id, Action remove) : IDisposable
{
    public uint Id => id;
    public void Dispose() => remove();
}

public sealed class ProtectionZone
{
    public string? Name { get; init; }
    public GameplayActions Deny { get; init; }
    public ZoneShape Shape { get; init; }
    public WorldPosition Center { get; init; }
    public double Radius { get; init; }
    public double MinY { get; init; }
    public double MaxY { get; init; }
    public IReadOnlyList<ulong> AllowedSteamIds { get; init; } = [];
    public bool AllowAdmins { get; init; }

    internal bool Holds(WorldPosition p)
    {
        double dx = p.X - Center.X, dy = p.Y - Center.Y, dz = p.Z - Center.Z;
        return p.Y >= MinY && p.Y <= MaxY && (Shape == ZoneShape.Sphere
            ? dx * dx + dy * dy + dz * dz <= Radius * Radius
            : Math.Abs(dx) <= Radius && Math.Abs(dz) <= Radius);
    }
}

public enum ZoneShape { Rectangle, Sphere }

[Flags]
public enum GameplayActions { None = 0, Build = 1, Break = 2, Terraform = 4, Interact = 8, Loot = 16, Craft = 32, Spawns = 64, All = 127 }

[AttributeUsage(AttributeTargets.Method)]
public sealed class SubscribeAttribute(EventPriority priority) : Attribute
{
    public EventPriority Priority => priority;
    public bool ReceiveCanceled { get; set; }
}

public enum EventPriority { Post }

public abstract class GameplayEvent
{
    public bool Canceled { get; set; }
    /// <summary>The zone that refused the action, or 0.</summary>
    public uint DeniedByZone { get; set; }
}

public sealed class BuildEvent : GameplayEvent
{
    public EntityId Player { get; init; }
    public BuildKind Kind { get; init; }
    public BuildOutcome Outcome { get; set; }
}

public enum BuildKind { Build, Place, Terraform, Break }

public enum BuildOutcome { Allowed, DeniedProtected }

public sealed class InteractEvent : GameplayEvent { public EntityId Guest { get; init; } }

public sealed class LootEvent : GameplayEvent { public EntityId Guest { get; init; } }

public sealed class CraftEvent : GameplayEvent { public EntityId Operator { get; init; } }
