using System.Globalization;
using System.Text.Json;
using System.Text.Json.Serialization;
using Kiln;

namespace Claims;

/// <summary>
/// Protected areas. Who may build, mine, take, or craft in a claim
/// is decided by <c>kiln.gameplay</c>; a refused player is told why in chat.
///
/// Claims live in <c>claims.json</c>:
/// <code>
/// { "claims": [ { "name": "Home village",
///                 "owner": "Builder",
///                 "shape": "rect",
///                 "center": [10540, 8060, 12727],
///                 "radius": 414,
///                 "owners": ["76561198000000000"],
///                 "deny": ["build", "break", "terraform", "containers", "craft"],
///                 "noSpawns": true } ] }
/// </code>
/// <c>shape</c> is <c>rect</c> or <c>sphere</c>. <c>minY</c>/<c>maxY</c> bound the height when
/// given. <c>owners</c> are Steam ids; <c>/claim trust</c> adds a trusted
/// player at runtime.
///
/// Admin: <c>/claim list | here &lt;name&gt; [radius] | trust &lt;name&gt; &lt;player&gt; |
/// remove &lt;name&gt; | reload</c>. <c>here</c> claims where you stand with the
/// default deny list and saves it.
/// </summary>
public sealed class ClaimsMod : Mod
{
    private static readonly JsonSerializerOptions Json = new()
    {
        WriteIndented = true,
        PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        ReadCommentHandling = JsonCommentHandling.Skip,
        AllowTrailingCommas = true,
        DefaultIgnoreCondition = JsonIgnoreCondition.WhenWritingNull,
    };

    private Config _config = new();
    private CommandRegistration? _command;
    private readonly Dictionary<uint, ClaimConfig> _byZone = new();
    private readonly List<ZoneHandle> _zones = new();
    /// <summary>Last time each (player, zone) pair was told off; so walking is not a chat flood.</summary>
    private readonly Dictionary<(uint Player, uint Zone), DateTime> _lastTold = new();
    /// <summary>Set while claims.json is not valid JSON, so Save never writes the empty memory config over it.</summary>
    private bool _configInvalid;

    private string ConfigPath => Path.Combine(Context.DataDirectory, "claims.json");

    public override void OnLoad()
    {
        if (!Kiln.Gameplay.Available)
        {
            Log.Warn("claims: kiln.gameplay is unavailable on this build; no protection");
            return;
        }
        Kiln.Gameplay.Enable();
        Load();
        if (Chat.Available)
        {
            _command = Commands.Register("claim", OnCommand,
                usage: "/claim list | here <name> [radius] | trust <name> <player> | remove <name> | reload",
                description: "Protected areas (Claims sample)");
        }
    }

    public override void OnUnload()
    {
        _command?.Dispose();
        foreach (var zone in _zones) zone.Dispose();
        _zones.Clear();
    }

    /// <summary>Reads claims.json (writing a starter file on first run) and registers every claim. Re-run by /claim reload.</summary>
    private void Load()
    {
        // Every existing zone is disposed before re-reading, so reload, trust and remove never
        // leave duplicate or stale protection registered.
        foreach (var zone in _zones) zone.Dispose();
        _zones.Clear();
        _byZone.Clear();
        Directory.CreateDirectory(Context.DataDirectory);
        if (!File.Exists(ConfigPath))
        {
            // A first run writes an empty config so the file exists for editing; the empty claim
            // list is then read back below.
            File.WriteAllText(ConfigPath, JsonSerializer.Serialize(new Config(), Json));
            Log.Info($"claims: wrote an empty {ConfigPath} (see claims.example.json next to the mod)");
        }
        try
        {
            _config = JsonSerializer.Deserialize<Config>(File.ReadAllText(ConfigPath), Json) ?? new Config();
            _configInvalid = false;
        }
        catch (JsonException ex)
        {
            Log.Error($"claims: {ConfigPath} is not valid JSON ({ex.Message}); no claims loaded");
            _config = new Config();
            _configInvalid = true;
            // On invalid JSON the old zones are already gone, so a broken file leaves the server
            // with no protection until it is fixed.
            return;
        }
        foreach (var claim in _config.Claims) Apply(claim);
        Log.Info($"claims: {_zones.Count} claim(s) protected: {string.Join(", ", _config.Claims.Select(c => c.Name))}");
    }

    /// <summary>Writes claims.json back from the memory config, unless the file could not be read.</summary>
    private void Save()
    {
        if (_configInvalid) throw new CommandException($"{ConfigPath} is not valid JSON; fix it and run /claim reload");
        File.WriteAllText(ConfigPath, JsonSerializer.Serialize(_config, Json));
    }

    /// <summary>Turns one claim into a registered zone; bad entries are warned past and skipped.</summary>
    private void Apply(ClaimConfig c)
    {
        // Claims without a three-element center are skipped before any zone is built, so list and
        // Load report them without registering protection.
        if (c.Center is not { Length: 3 })
        {
            Log.Warn($"claims: claim '{c.Name}' has no center [x, y, z]; skipped");
            return;
        }
        var center = new WorldPosition(c.Center[0], c.Center[1], c.Center[2]);
        var deny = GameplayActions.None;
        // Unknown deny names map to None and are silently ignored; "dig" and "containers" are
        // aliases. A claim whose only words are unknown ends up denying nothing and is skipped
        // below.
        foreach (var name in c.Deny)
            deny |= name.ToLowerInvariant() switch
            {
                "build" => GameplayActions.Build,
                "break" => GameplayActions.Break,
                "terraform" or "dig" => GameplayActions.Terraform,
                "interact" or "containers" => GameplayActions.Interact,
                "loot" => GameplayActions.Loot,
                "craft" => GameplayActions.Craft,
                "all" => GameplayActions.All,
                _ => GameplayActions.None,
            };
        if (c.NoSpawns) deny |= GameplayActions.Spawns;
        if (deny == GameplayActions.None)
        {
            Log.Warn($"claims: claim '{c.Name}' denies nothing; skipped");
            return;
        }
        // Ids that fail to parse as plain digits become 0 and are dropped, so a typo in owners
        // removes that player rather than failing the claim. NumberStyles.None rejects signs and
        // spaces.
        ulong[] owners = c.Owners
            .Select(s => ulong.TryParse(s, NumberStyles.None, CultureInfo.InvariantCulture, out var v) ? v : 0UL)
            .Where(v => v != 0)
            .ToArray();
        // Anything other than "sphere", including a missing shape, becomes a rectangle.
        var shape = c.Shape?.ToLowerInvariant() == "sphere" ? ZoneShape.Sphere : ZoneShape.Rectangle;
        try
        {
            var zone = new ProtectionZone
            {
                Name = c.Name,
                Deny = deny,
                Shape = shape,
                Center = center,
                Radius = c.Radius,
                MinY = c.MinY ?? center.Y - 64,
                MaxY = c.MaxY ?? center.Y + 256,
                AllowedSteamIds = owners,
                AllowAdmins = c.AllowAdmins,
            };
            var handle = Kiln.Gameplay.Protect(zone);
            _zones.Add(handle);
            // Handle ids map back to the claim config so a denial event's zone id can name the
            // claim and its owner.
            _byZone[handle.Id] = c;
        }
        catch (ArgumentException ex)
        {
            Log.Warn($"claims: claim '{c.Name}' refused: {ex.Message}");
        }
    }

    /// <summary>
    /// Tells a player why their action was refused; throttled so steady
    /// travel or in-game looting does not spam their chat.
    /// </summary>
    private void Tell(EntityId player, uint zone, string action)
    {
        // Only players are told; non-players, zones from other mods not in _byZone, and servers
        // without chat return quietly.
        if (!player.IsPlayer || !_byZone.TryGetValue(zone, out var claim) || !Chat.Available) return;
        var now = DateTime.UtcNow;
        // Throttling is per player and per zone, so crossing into a second claim still warns at
        // once; with the default 3 seconds a player gets at most one line every 3 seconds per
        // claim.
        if (_lastTold.TryGetValue((player.Value, zone), out var last) &&
            (now - last).TotalSeconds < _config.CooldownSeconds) return;
        // The timestamp is stored before sending, so a failed Tell still counts toward the
        // cooldown.
        _lastTold[(player.Value, zone)] = now;
        var message = _config.Message
            .Replace("{name}", claim.Name)
            .Replace("{owner}", claim.Owner ?? "someone else")
            .Replace("{action}", action);
        try { Chat.Tell(player, message); }
        catch (InvalidOperationException) { /* the player left */ }
        Log.Info($"claims: {player} refused '{action}' in '{claim.Name}'");
    }

    /// <summary>
    /// Post priority with ReceiveCanceled sees events after protection has cancelled them; this
    /// handler only reports and never decides.
    /// </summary>
    [Subscribe(EventPriority.Post, ReceiveCanceled = true)]
    private void OnBuild(BuildEvent e)
    {
        // Only refusals by a protection zone are reported; other build outcomes are ignored.
        if (e.Outcome != BuildOutcome.DeniedProtected) return;
        Tell(e.Player, e.DeniedByZone, e.Kind switch
        {
            BuildKind.Build or BuildKind.Place => "build",
            BuildKind.Terraform => "dig or reshape the ground",
            _ => "take buildings apart",
        });
    }

    [Subscribe(EventPriority.Post, ReceiveCanceled = true)]
    private void OnInteract(InteractEvent e)
    {
        // DeniedByZone of 0 means something other than a zone cancelled the action, so no claim
        // message is sent.
        if (e.Canceled && e.DeniedByZone != 0) Tell(e.Guest, e.DeniedByZone, "use that");
    }

    [Subscribe(EventPriority.Post, ReceiveCanceled = true)]
    private void OnLoot(LootEvent e)
    {
        if (e.Canceled && e.DeniedByZone != 0) Tell(e.Guest, e.DeniedByZone, "take that");
    }

    [Subscribe(EventPriority.Post, ReceiveCanceled = true)]
    private void OnCraft(CraftEvent e)
    {
        if (e.Canceled && e.DeniedByZone != 0) Tell(e.Operator, e.DeniedByZone, "craft at that station");
    }

    private void OnCommand(CommandContext ctx)
    {
        // With no arguments the command lists claims.
        var sub = ctx.ArgOrDefault(0, "list").ToLowerInvariant();
        // list works for everyone; the rest changes protection, so admins only.
        if (sub == "list")
        {
            if (_config.Claims.Count == 0) ctx.Reply("No claims.");
            foreach (var c in _config.Claims)
                ctx.Reply($"{c.Name}: " +
                    $"{(c.Center is { Length: 3 } q ? $"({q[0]:F0}, {q[1]:F0}, {q[2]:F0})" : "?")} " +
                    $"r {c.Radius:F0}, {c.Owners.Count} owner(s), denies {string.Join("/", c.Deny)}" +
                    $"{(c.NoSpawns ? ", no spawns" : "")}");
            return;
        }
        // Everything past list changes protection, so non-admins stop here.
        if (!ctx.Source.IsAdmin) throw new CommandException("only admins can change claims");
        switch (sub)
        {
            case "here":
            {
                if (!ctx.Source.IsPlayer) throw new CommandException("run it in game, where the claim should be");
                var name = ctx.Arg(1);
                // A radius given by the admin is clamped to 2..500 below; 1000 becomes 500, and
                // the default is 32.
                var radius = ctx.Args.Count > 2 ? ctx.Double(2) : 32;
                var pos = Kiln.Players.PositionOf(ctx.Source.Player!) ?? throw new CommandException("your position is unknown");
                // Names are matched case-insensitively here and in Find, so "Home" and "home"
                // cannot coexist.
                if (_config.Claims.Any(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)))
                    throw new CommandException($"a claim named '{name}' exists");
                var steam = ctx.Source.SteamId;
                var claim = new ClaimConfig
                {
                    Name = name,
                    Owner = ctx.Source.Name,
                    Center = new[] { pos.X, pos.Y, pos.Z },
                    Radius = Math.Clamp(radius, 2, 500),
                    Owners = steam == 0 ? [] : [steam.ToString(CultureInfo.InvariantCulture)],
                };
                // The claim is saved before Apply, so it persists even if the zone is refused; a
                // later reload will try it again.
                _config.Claims.Add(claim);
                Save();
                Apply(claim);
                ctx.Reply($"Claim '{name}' created around {pos} (radius {claim.Radius:F0} m){(steam == 0 ? "; your Steam id is unknown, trust yourself with /claim trust" : "")}.");
                break;
            }
            case "trust":
            {
                var claim = Find(ctx.Arg(1));
                var target = ctx.Player(2);
                // Only online players have a Steam id here, so an offline target cannot be
                // trusted.
                ulong steam = Kiln.Players.Find(target.Entity)?.SteamId ?? 0;
                if (steam == 0) throw new CommandException($"{target.Name}'s Steam id is unknown");
                var id = steam.ToString(CultureInfo.InvariantCulture);
                if (!claim.Owners.Contains(id)) claim.Owners.Add(id);
                Save();
                // Zones hold their allowed ids from registration, so the whole set is reloaded for
                // the new owner to take effect.
                Load();
                ctx.Reply($"{target.Name} may now use '{claim.Name}'.");
                break;
            }
            case "remove":
            {
                var claim = Find(ctx.Arg(1));
                _config.Claims.Remove(claim);
                Save();
                // Load disposes the removed claim's zone along with the others and registers what
                // remains.
                Load();
                ctx.Reply($"Claim '{claim.Name}' removed.");
                break;
            }
            case "reload":
                Load();
                ctx.Reply($"{_zones.Count} claim(s) loaded.");
                break;
            default:
                throw new CommandException("usage: /claim list | here <name> [radius] | trust <name> <player> | remove <name> | reload");
        }
    }

    private ClaimConfig Find(string name) =>
        _config.Claims.FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
            ?? throw new CommandException($"no claim named '{name}'");

    private sealed class Config
    {
        public string Message { get; set; } = "{name} belongs to {owner}: you cannot {action} here.";
        public double CooldownSeconds { get; set; } = 3;
        public List<ClaimConfig> Claims { get; set; } = new();
    }

    private sealed class ClaimConfig
    {
        /// <summary>Name may be null from JSON; Find and the duplicate check then match nothing.</summary>
        public string? Name { get; set; }
        public string? Owner { get; set; }
        public string? Shape { get; set; }
        /// <summary>X, Y, Z.</summary>
        public double[]? Center { get; set; }
        public double Radius { get; set; }
        public double? MinY { get; set; }
        public double? MaxY { get; set; }
        /// <summary>Steam ids (decimal strings) allowed in.</summary>
        public List<string> Owners { get; set; } = new();
        /// <summary>build, break, terraform (dig), interact, loot, craft. Unset = build + break.</summary>
        public List<string> Deny { get; set; } = new() { "build", "break" };
        public bool NoSpawns { get; set; }
        public bool AllowAdmins { get; set; }
    }
}
