/*
 * Each test loads ClaimsMod into a fresh KilnServer whose printed lines are collected in a list,
 * with its own temporary data directory that is deleted afterwards. Start can write claims.json
 * before loading, because loading is when the mod reads its claims. Join places players, and Said
 * runs one chat line and returns only the lines it produced. The tests then check protection
 * through Try, the command replies, and what the mod saved to the file.
 */
using Claims;
using Kiln;

namespace ClaimsMod.Tests;

/// <summary>ClaimsMod loaded on the stand-in Kiln server, as examples/ClaimsServer loads it.</summary>
public sealed class ClaimsModTests : IDisposable
{
    /// <summary>
    /// xUnit builds a new instance for each test and disposes it afterwards, so each test gets an
    /// empty directory of its own.
    /// </summary>
    private readonly string _dir = Directory.CreateTempSubdirectory().FullName;
    private readonly List<string> _out = new();
    private readonly KilnServer _server;
    private readonly Claims.ClaimsMod _mod = new();

    /// <summary>
    /// KilnServer.Print goes straight to _out.Add, so warnings, errors, chat and replies all land
    /// in this one list in order.
    /// </summary>
    public ClaimsModTests() => _server = new KilnServer(_out.Add);

    public void Dispose() => Directory.Delete(_dir, true);

    /// <summary>
    /// Home gives no deny list, yet ListShowsEveryClaimToAnyone expects it to deny build/break, so
    /// a stranger at the default join spot (0, 64, 0) is refused a build there.
    /// </summary>
    private const string Home = """{ "name": "Home", "owner": "Ann", "center": [0, 64, 0], "radius": 10, "owners": ["7"] }""";

    private void Start(params string[] claims)
    {
        // The $$ raw string keeps single braces literal and interpolates only inside double
        // braces; with no claims given, no file is written and the mod starts from an empty
        // directory.
        if (claims.Length > 0) File.WriteAllText(Path.Combine(_dir, "claims.json"), $$"""{ "claims": [{{string.Join(",", claims)}}] }""");
        _server.Load(_mod, _dir);
    }

    /// <summary>
    /// A steam id of 0 means unknown to the stub's Player; the default position lies inside Home.
    /// </summary>
    private Player Join(string name, ulong steam = 0, bool admin = false, double x = 0, double y = 64, double z = 0) =>
        _server.Join(name, steam, new WorldPosition(x, y, z), admin);

    private string Said(Player? who, string line)
    {
        // Clearing first leaves out lines from loading or earlier commands, so the result holds
        // only this line's output.
        _out.Clear();
        _server.Say(who, line);
        return string.Join("\n", _out);
    }

    [Fact]
    public void FirstLoadWritesAnEmptyConfigAndRegistersTheCommand()
    {
        Start();
        Assert.True(File.Exists(Path.Combine(_dir, "claims.json")));
        Assert.Equal("[to Bo] No claims.", Said(Join("Bo"), "/claim"));
        _server.Unload(_mod);
        // Unload disposes the command registration, so the same command from the console (a null
        // player) is no longer known.
        Assert.Contains("unknown command", Said(null, "/claim list"));
    }

    [Fact]
    public void LoadProtectsGoodClaimsAndWarnsPastBadOnes()
    {
        // One good claim, then one with no center, one whose only deny entry is not an action, and
        // one with radius 0, which the stub's Protect rejects with an ArgumentException.
        Start(Home, """{ "name": "NoCenter", "radius": 5 }""", """{ "name": "Idle", "center": [50, 64, 0], "radius": 5, "deny": ["fly"] }""",
            """{ "name": "Flat", "center": [90, 64, 0], "radius": 0 }""");
        Assert.Contains(_out, l => l.StartsWith("[warn] claims: claim 'NoCenter' has no center"));
        Assert.Contains(_out, l => l.StartsWith("[warn] claims: claim 'Idle' denies nothing"));
        Assert.Contains(_out, l => l.StartsWith("[warn] claims: claim 'Flat' refused"));
        Assert.False(_server.Try(Join("Bo"), "build"));
        // Cy and Di stand on the skipped claims, so being allowed there shows that those claims
        // were never protected.
        Assert.True(_server.Try(Join("Cy", x: 50), "build"));
        Assert.True(_server.Try(Join("Di", x: 90), "build"));
        _server.Unload(_mod);
        Assert.True(_server.Try(Join("Ed"), "build"));
    }

    [Fact]
    public void InvalidJsonOnReloadLeavesNoClaims()
    {
        Start(Home);
        File.WriteAllText(Path.Combine(_dir, "claims.json"), "{ nope");
        Said(null, "/claim reload");
        Assert.Contains(_out, l => l.StartsWith("[error] claims:") && l.Contains("not valid JSON"));
        Assert.True(_server.Try(Join("Bo"), "build"));
        Assert.EndsWith("is not valid JSON; fix it and run /claim reload", Said(Join("Ann", 7, admin: true), "/claim here Yard"));
        // The broken file is left as written and is not replaced with an empty config.
        Assert.Equal("{ nope", File.ReadAllText(Path.Combine(_dir, "claims.json")));
    }

    [Fact]
    public void NoGameplayMeansNoProtectionAndNoChatMeansNoCommand()
    {
        _server.GameplayAvailable = false;
        Start(Home);
        Assert.Equal("[warn] claims: kiln.gameplay is unavailable on this build; no protection", Assert.Single(_out));
        Assert.True(_server.Try(Join("Bo"), "build"));

        // This second server reads the same directory, which already holds Home from Start, so Bo
        // is refused at the origin even though no chat command exists.
        var quiet = new KilnServer(_out.Add) { ChatAvailable = false };
        quiet.Load(new Claims.ClaimsMod(), _dir);
        var bo = quiet.Join("Bo", 0, new WorldPosition(0, 64, 0), false);
        _out.Clear();
        Assert.False(quiet.Try(bo, "build"));
        quiet.Say(bo, "/claim");
        Assert.Equal(["[to Bo] unknown command: /claim"], _out);
    }

    [Fact]
    public void ListShowsEveryClaimToAnyone()
    {
        Start(Home, """{ "name": "Pen", "center": [50, 64, 0], "radius": 5, "deny": ["all"], "noSpawns": true }""");
        Assert.Equal("[to Bo] Home: (0, 64, 0) r 10, 1 owner(s), denies build/break\n[to Bo] Pen: (50, 64, 0) r 5, 0 owner(s), denies all, no spawns",
            Said(Join("Bo"), "/claim list"));
    }

    [Fact]
    public void HereClaimsWhereTheAdminStands()
    {
        Start();
        var ann = Join("Ann", 7, admin: true, x: 100);
        // A requested radius of 1000 is reported as 500 m. Bo at x 550 is 450 from the center at x
        // 100, which is inside the default rectangle, so he is refused.
        Assert.Equal("[to Ann] Claim 'Yard' created around (100, 64, 0) (radius 500 m).", Said(ann, "/claim here Yard 1000"));
        Assert.Contains("\"Yard\"", File.ReadAllText(Path.Combine(_dir, "claims.json")));
        Assert.True(_server.Try(ann, "build"));
        Assert.False(_server.Try(Join("Bo", x: 550), "build"));

        // Claim names clash regardless of case.
        Assert.Equal("[to Ann] a claim named 'yard' exists", Said(ann, "/claim here yard"));
        Assert.Contains("your Steam id is unknown", Said(Join("Cy", admin: true, x: -900), "/claim here Shed"));
        // The console has no position, so it cannot claim "here".
        Assert.Equal("[to console] run it in game, where the claim should be", Said(null, "/claim here Den"));
        Assert.Equal("[to Bo] only admins can change claims", Said(Join("Bo"), "/claim here Den"));
        Assert.Equal("[to Ann] usage: /claim list | here <name> [radius] | trust <name> <player> | remove <name> | reload", Said(ann, "/claim frob"));
    }

    [Fact]
    public void TrustLetsAnOnlinePlayerWithASteamIdIn()
    {
        Start(Home);
        var bo = Join("Bo", 8);
        Assert.False(_server.Try(bo, "build"));
        // Only the final reply line is compared, since trust may print other lines before it.
        Assert.Equal("[to console] Bo may now use 'Home'.", Said(null, "/claim trust Home Bo").Split('\n')[^1]);
        Assert.True(_server.Try(bo, "build"));

        Join("Cy");
        Assert.Equal("[to console] Cy's Steam id is unknown", Said(null, "/claim trust Home Cy"));
        // Di has steam id 9 but is offline, and the test expects the same "unknown" reply as for
        // Cy, who has id 0.
        _server.Leave(Join("Di", 9));
        Assert.Equal("[to console] Di's Steam id is unknown", Said(null, "/claim trust Home Di"));
        Assert.Equal("[to console] no claim named 'Barn'", Said(null, "/claim trust Barn Bo"));
    }

    [Fact]
    public void RemoveDropsTheClaimAndItsProtection()
    {
        Start(Home);
        Assert.Equal("[to console] Claim 'Home' removed.", Said(null, "/claim remove home").Split('\n')[^1]);
        Assert.True(_server.Try(Join("Bo"), "build"));
        Assert.DoesNotContain("Home", File.ReadAllText(Path.Combine(_dir, "claims.json")));
        // Reloading the saved file finds no claims, which confirms the removal was written to
        // disk.
        Assert.EndsWith("[to console] 0 claim(s) loaded.", Said(null, "/claim reload"));
    }

    [Theory]
    [InlineData("build", "build"), InlineData("place", "build"), InlineData("terraform", "dig or reshape the ground"),
     InlineData("break", "take buildings apart"), InlineData("interact", "use that"), InlineData("loot", "take that"),
     InlineData("craft", "craft at that station")]
    public void RefusedPlayersAreToldWhy(string action, string told)
    {
        Start("""{ "name": "Home", "owner": "Ann", "center": [0, 64, 0], "radius": 10, "deny": ["all"] }""");
        var bo = Join("Bo");
        // Clearing here makes _out[0] the refusal notice rather than a load line.
        _out.Clear();
        Assert.False(_server.Try(bo, action));
        Assert.Equal($"[to Bo] Home belongs to Ann: you cannot {told} here.", _out[0]);
    }

    [Fact]
    public void RefusalsAreToldOncePerCooldownPerClaim()
    {
        Start(Home, """{ "name": "Barn", "center": [50, 64, 0], "radius": 5 }""");
        var bo = Join("Bo");
        _out.Clear();
        // Break is also refused at Home, but Bo is told only once for Home; Barn, which has no
        // owner, gets a notice of its own.
        _server.Try(bo, "build");
        _server.Try(bo, "break");
        bo.Position = new WorldPosition(50, 64, 0);
        _server.Try(bo, "build");
        Assert.Equal(["[to Bo] Home belongs to Ann: you cannot build here.", "[to Bo] Barn belongs to someone else: you cannot build here."],
            _out.Where(l => l.StartsWith("[to")));
    }

    [Fact]
    public void ShapeHeightOwnersAndAdminsShapeTheZone()
    {
        Start("""{ "name": "Dome", "shape": "Sphere", "center": [0, 64, 0], "radius": 10, "owners": ["x1", "7"], "allowAdmins": true }""",
            """{ "name": "Plot", "center": [100, 64, 0], "radius": 10, "maxY": 70 }""");
        // Bo at (9, 64, 9) is √162 ≈ 12.7 from Dome's center, beyond its sphere radius of 10. Cy
        // at (109, 64, 9) has |dx| and |dz| of 9 ≤ 10, inside Plot's rectangle.
        Assert.True(_server.Try(Join("Bo", x: 9, z: 9), "build"));
        Assert.False(_server.Try(Join("Cy", x: 109, z: 9), "build"));
        // y 71 is above Plot's maxY of 70, so Di stands outside it.
        Assert.True(_server.Try(Join("Di", x: 100, y: 71), "build"));
        Assert.False(_server.Try(Join("Gus"), "build"));
        // Ann's id 7 is among Dome's owners, and Eve passes by allowAdmins; Fay is an admin too
        // but stands in Plot, which has no allowAdmins, so she is refused.
        Assert.True(_server.Try(Join("Ann", 7), "build"));
        Assert.True(_server.Try(Join("Eve", admin: true), "build"));
        Assert.False(_server.Try(Join("Fay", admin: true, x: 100), "build"));
    }
}
