Imports System.Threading

' Jobs 13 to 15: the minigun, the rocket and the on-screen message.
Public Class WeaponTests
    Inherits GameTest

    ''' <summary>
    ''' One vehicle shared by the rocket tests: the rocket attaches to it, and the blast test moves
    ''' it next to the impact to check that the carrier is not destroyed.
    ''' </summary>
    Private ReadOnly car As New Vehicle

    ''' <summary>
    ''' Returns the argument array of the only logged call with this name; Single throws if the call
    ''' was made zero times or more than once.
    ''' </summary>
    Private Function Args(ByVal name As String) As Object()
        Return Calls(name).Single()
    End Function

    <Fact>
    Public Sub MinigunShootsFromItsCarrierTowardsTheTarget()
        Dim gun As New SomeNativeCalls.TMinigun With {.shootOffset = New Vector3(0, 2, 0), .FXOffset = New Vector3(0, 3, 0), .range = 100}
        ' With no carrier the shot is refused and no native call is logged.
        Assert.False(gun.shoot(New Vector3(10, 50, 0)))
        Assert.Empty(Native.Function.Log)
        gun.veh = New Vehicle With {.Position = New Vector3(10, 0, 0)}
        Assert.True(gun.shoot(New Vector3(10, 50, 0)))
        ' The start is the carrier position plus shootOffset, (10,0,0)+(0,2,0)=(10,2,0). The end
        ' is the start moved range units towards the target, here straight up: (10,102,0). The
        ' range of 100 is the last argument.
        Assert.Equal(New Object() {10.0F, 2.0F, 0.0F, 10.0F, 102.0F, 0.0F, 100}, Args("FIRE_SINGLE_BULLET"))
        Assert.Equal({"wpn_bullet_trace", "muz_minigun"}, Calls("TRIGGER_PTFX").Select(Function(a) CStr(a(0))))
        ' The effects sit at the carrier plus FXOffset, (10,3,0), with a rotation of -90.
        Assert.Equal(New Object() {10.0F, 3.0F, 0.0F, -90.0F}, Calls("TRIGGER_PTFX")(0).Skip(1).Take(4).ToArray())
        Assert.Empty(Calls("TRIGGER_PTFX_ON_OBJ"))
        gun.veh = Nothing
        gun.obj = New GTA.Object
        ' With an object as the carrier instead of a vehicle, an extra shell-ejection effect is
        ' played on that object.
        gun.shoot(New Vector3(10, 50, 0))
        Assert.Equal("weap_ejected_rifle", Args("TRIGGER_PTFX_ON_OBJ")(0))
    End Sub

    <Fact>
    Public Sub MinigunRefusesAShotTooSoon()
        Dim gun As New SomeNativeCalls.TMinigun With {.veh = car, .timeWaitShootAgain = 150}
        ' A new gun refuses its first shot, so timeWaitShootAgain (150 ms) must pass after
        ' creation as well as after each shot.
        Assert.False(gun.shoot(Vector3.WorldUp))
        Thread.Sleep(200)
        Assert.True(gun.shoot(Vector3.WorldUp))
        Assert.False(gun.shoot(Vector3.WorldUp))
    End Sub

    Private Function LaunchedRocket() As SomeNativeCalls.TRocket
        ' Builds a rocket that is attached to the shared car and already fired along +x.
        Dim r As New SomeNativeCalls.TRocket With {.carToAttach = car, .attachOffset = New Vector3(0, 0, 1), .Rocket = World.CreateObject("cj_rpg_rocket", Vector3.Zero)}
        r.attach()
        r.shoot(New Vector3(1, 0, 0))
        Return r
    End Function

    <Fact>
    Public Sub RocketAttachesThenShootsOnce()
        Dim r As New SomeNativeCalls.TRocket With {.carToAttach = car}
        ' Shooting without a Rocket object is refused.
        Assert.False(r.shoot(Vector3.WorldUp))
        r.Rocket = World.CreateObject("cj_rpg_rocket", Vector3.Zero)
        r.attach()
        Assert.Same(car, r.Rocket.AttachedTo)
        Assert.False(r.Rocket.Visible)
        Assert.True(r.shoot(New Vector3(0, 1, 0)))
        Assert.Null(r.Rocket.AttachedTo)
        Assert.True(r.Rocket.Visible AndAlso r.Rocket.RecordsCollisions)
        ' The launch force is the direction scaled to 80.
        Assert.Equal(New Vector3(0, 80, 0), r.Rocket.Forces.Single())
        Assert.Equal({"weap_rocket_player", r.Rocket}, Args("START_PTFX_ON_OBJ").Take(2))
        Assert.Equal({r.flightSoundID, "GENERAL_WEAPONS_ROCKET_LOOP", r.Rocket}, Args("PLAY_SOUND_FROM_OBJECT"))
        Assert.Equal({r.shootSound, r.shootSound2}, Calls("PLAY_SOUND_FROM_VEHICLE").Select(Function(a) a(1)))
        ' A rocket that is already in flight cannot be fired again.
        Assert.False(r.shoot(Vector3.WorldUp))
    End Sub

    <Fact>
    Public Sub RocketTurnsFromTheCarTowardsItsDirection()
        Dim r As SomeNativeCalls.TRocket = LaunchedRocket()
        r.tick()
        r.tick()
        Dim velocities As List(Of Object()) = Calls("SET_OBJECT_INITIAL_VELOCITY")
        Assert.Equal({0.0, 80.0}, {Math.Round(velocities(0)(1), 3), Math.Round(velocities(0)(2), 3)})
        ' The first velocity is (0,80). The second moves a tenth of the way towards the shot
        ' direction: 0.9·(0,80)+0.1·(80,0)=(8,72).
        Assert.Equal({8.0, 72.0}, {Math.Round(velocities(1)(1), 3), Math.Round(velocities(1)(2), 3)})
    End Sub

    <Fact>
    Public Sub RocketExplodesOnACollisionWithTheFakeBlastThenReattaches()
        Dim r As SomeNativeCalls.TRocket = LaunchedRocket()
        r.fakeExplosionRadius = 10
        r.Rocket.HasCollided = True
        ' A collision right after launch is ignored and its flag cleared; after the 150 ms sleep
        ' the same collision counts.
        Assert.False(r.tick())
        Assert.False(r.Rocket.HasCollided)
        ' The rocket lands at (0,20,0). hit is 4 units away, weak is 9 units away with low health,
        ' the carrier is 2 units away with equal health, and the peds are 5 units away.
        Dim hit As New Vehicle With {.Position = New Vector3(0, 24, 0)}, weak As New Vehicle With {.Position = New Vector3(0, 11, 0), .Health = 100}
        car.Position = New Vector3(0, 22, 0) : car.Health = 100
        Dim walker As New Ped With {.Position = New Vector3(0, 25, 0)}, seated As New Ped With {.Position = walker.Position, .CurrentVehicle = hit}, spared As New Ped With {.Position = walker.Position}
        r.protectedPedsList.Add(spared)
        World.Vehicles.AddRange({hit, weak, car})
        World.Peds.AddRange({walker, seated, spared})
        Thread.Sleep(150)
        r.Rocket.Position = New Vector3(0, 20, 0)
        r.Rocket.HasCollided = True
        Assert.True(r.tick())
        Assert.Equal(New Vector3(0, 20, 0), Args("World.AddExplosion")(0))
        Assert.Equal(New Object() {hit, 0.0F, 20.0F, 0.0F, 300.0, 600.0}, Calls("damage_car").Single(Function(a) a(0) Is hit))
        ' The push on the struck vehicle has a length of 6.
        Assert.Equal(6, hit.Forces.Single().DistanceTo(Vector3.Zero), 3)
        Assert.True(weak.Exploded)
        ' The carrier survives even though it is closer and as weak as the vehicle that blew up.
        Assert.False(car.Exploded)
        Assert.Equal(5000, walker.RagdollTime)
        ' A ped on foot takes 100 damage and a seated ped 10; the protected ped gets no
        ' DAMAGE_CHAR call.
        Assert.Equal({New Object() {walker, 100}, New Object() {seated, 10}}, Calls("DAMAGE_CHAR"))
        ' The tick after the explosion puts the rocket back on its car.
        r.tick()
        Assert.Same(car, r.Rocket.AttachedTo)
    End Sub

    <Fact>
    Public Sub RocketExplodesAfterTheTimeOut()
        Dim r As SomeNativeCalls.TRocket = LaunchedRocket()
        Thread.Sleep(2900)
        ' The flight times out between 2.9 s and 3.1 s and explodes exactly once.
        Assert.False(r.tick())
        Thread.Sleep(200)
        Assert.True(r.tick())
        Assert.Single(Calls("World.AddExplosion"))
    End Sub

    Private Function MessageFrame(ByVal msg As SomeNativeCalls.TDisplayMsg) As List(Of DrawCall)
        ' Runs one Tick on a fresh Graphics and returns only that frame's draw calls.
        Dim g As New GTA.Graphics
        msg.Tick(New GraphicsEventArgs(g))
        Return g.Drawn
    End Function

    <Fact>
    Public Sub MessageIsDrawnCentredForItsTime()
        ' A SomeNativeCalls is created before drawing and created again after the resolution
        ' changes, which the scaling checks depend on.
        Dim helpers As New SomeNativeCalls()
        Dim msg As New SomeNativeCalls.TDisplayMsg
        msg.Display("Hello", 40)
        Dim drawn As List(Of DrawCall) = MessageFrame(msg)
        Assert.Equal({"Rectangle", "Text"}, drawn.Select(Function(d) d.Kind))
        ' Centred text spans the whole 1680-wide screen from X 0 and is padded with four spaces.
        Assert.Equal({"Hello    ", TextAlignment.Center, 0.0F, 950.0F, 1680.0F}, {drawn(1).Text, drawn(1).Alignment, drawn(1).X, drawn(1).Y, drawn(1).Width})
        Assert.Equal(2, MessageFrame(msg).Count)
        ' The message shows for two frames, and the third frame draws nothing.
        Assert.Empty(MessageFrame(msg))
    End Sub

    <Fact>
    Public Sub MessageAtItsOwnPositionAndABlankOne()
        Dim helpers As New SomeNativeCalls()
        Dim msg As New SomeNativeCalls.TDisplayMsg With {.bCenter = False}
        msg.Display("Hello")
        Assert.Equal(815, MessageFrame(msg).Single(Function(d) d.Kind = "Text").X)
        ' At another resolution x is scaled once, by the width coefficient.
        Game.Resolution = New Drawing.Size(1920, 1080)
        helpers = New SomeNativeCalls()
        msg.Display("Hello")
        ' A text X of 815 is scaled once, by 1920/1680.
        Assert.Equal(815 * 1920 / 1680, MessageFrame(msg).Single(Function(d) d.Kind = "Text").X, 3)
        msg.Display("   ")
        ' A message of only spaces draws nothing.
        Assert.Empty(MessageFrame(msg))
    End Sub
End Class
