' Jobs 11 and 12: the parsers and the wrappers of the game's native helpers.
Public Class HelperTests
    Inherits GameTest

    ''' <summary>
    ''' Field initializers run after GameTest's constructor, so each test gets a SomeNativeCalls
    ''' built against the reset game with no App.ini in place. xUnit makes a new instance of the
    ''' class for every test.
    ''' </summary>
    Private ReadOnly helpers As New SomeNativeCalls()

    <Fact>
    Public Sub StringToVector3ReadsEachPartOrKeepsTheDefault()
        Dim def As New Vector3(1, 2, 3)
        ' Labels match whatever their case, so the upper-case X still fills the first part, giving
        ' (12, -3.5, 7).
        Assert.Equal(New Vector3(12, -3.5, 7), SomeNativeCalls.StringToVector3("X:12 y:-3.5 z:7", def))
        ' With no y part, the default's Y of 2 is kept.
        Assert.Equal(New Vector3(12, 2, 7), SomeNativeCalls.StringToVector3("x:12 z:7", def))
        ' Parts that are present but do not parse, such as x:abc and the empty y:, also keep the
        ' default's values, so only z changes, to 9.
        Assert.Equal(New Vector3(1, 2, 9), SomeNativeCalls.StringToVector3("x:abc y: z:9", def))
    End Sub

    <Fact>
    Public Sub NumbersAndColoursParseOrGiveTheDefault()
        Assert.Equal(42, SomeNativeCalls.stringToInt32("42", 7))
        ' The integer parser turns down a decimal such as 4.2 and gives the default 7 rather than
        ' rounding it.
        Assert.Equal(7, SomeNativeCalls.stringToInt32("4.2", 7))
        Assert.Equal(4.25, SomeNativeCalls.stringToDouble("4.25", 7))
        ' Text that is not a number gives the default, returned as a Double.
        Assert.Equal(7.0, SomeNativeCalls.stringToDouble("four", 7))
        ' Colours are matched by their ColorIndex name, and an unknown name such as Plaid gives
        ' the default passed in.
        Assert.Equal(ColorIndex.TaxiYellow, helpers.strToCarColor("TaxiYellow", ColorIndex.Black))
        Assert.Equal(ColorIndex.Black, helpers.strToCarColor("Plaid", ColorIndex.Black))
    End Sub

    <Fact>
    Public Sub DegreeAndRadianVectorsConvertEachPart()
        Dim radians As Vector3 = SomeNativeCalls.convertVec3DegreeToRadian(New Vector3(180, 90, -45))
        ' 180, 90 and -45 degrees come out as pi, pi/2 and -pi/4, which round to 3.14159, 1.5708
        ' and -0.7854.
        Assert.Equal({3.14159, 1.5708, -0.7854}, {Math.Round(radians.X, 5), Math.Round(radians.Y, 4), Math.Round(radians.Z, 4)})
        ' Converting back is expected to give the exact degrees again, not just close ones.
        Assert.Equal(New Vector3(180, 90, -45), SomeNativeCalls.convertVec3RadianToDegree(radians))
    End Sub

    <Fact>
    Public Sub ScreenHelpersPrintFadeAndWait()
        Dim clock As Stopwatch = Stopwatch.StartNew()
        ' waitEx must block the calling thread for at least the given number of milliseconds.
        SomeNativeCalls.waitEx(60)
        Assert.True(clock.ElapsedMilliseconds >= 60)
        SomeNativeCalls.fadeScreenToBlack(10)
        SomeNativeCalls.fadeScreenBackToNormal(10)
        ' debugMsg writes the message to the console as well as to the game's screen.
        Assert.Contains("hello", Printed(Sub() SomeNativeCalls.debugMsg("hello")))
        ' These three entries are the whole log, which shows that waitEx logged no native call.
        ' The fades are logged as Game.FadeScreenOut and Game.FadeScreenIn with their duration.
        Assert.Equal({"Game.FadeScreenOut 10", "Game.FadeScreenIn 10", "PRINT_STRING_WITH_LITERAL_STRING_NOW STRING"}, Logged())
        ' The screen print passes the literal STRING first and the message as its second argument.
        Assert.Equal("hello", Calls("PRINT_STRING_WITH_LITERAL_STRING_NOW")(0)(1))
    End Sub

    <Fact>
    Public Sub AttachBlipToCoordReturnsTheGamesBlipThere()
        ' The blip handed back is the one placed at the given coordinate.
        Assert.Equal(New Vector3(1, 2, 3), helpers.attachBlipToCoord(New Vector3(1, 2, 3)).Position)
    End Sub

    <Fact>
    Public Sub RequestModelWaitsForTheModelOrTimesOut()
        ' With the default handlers the model counts as loaded, so the request succeeds.
        Assert.True(helpers.requestModel(1234))
        ' REQUEST_MODEL is sent exactly once, with the model number.
        Assert.Equal(1234, Calls("REQUEST_MODEL").Single()(0))
        ' From here on the game never reports the model as loaded.
        Native.Function.Handlers("HAS_MODEL_LOADED") = Function(a) False
        Dim clock As Stopwatch = Stopwatch.StartNew()
        ' The second argument is a wait limit in milliseconds. Once it runs out the call gives
        ' False, and the clock shows it waited at least that long but not far past it.
        Assert.False(helpers.requestModel(99, 100))
        Assert.InRange(clock.ElapsedMilliseconds, 100, 1000)
    End Sub

    <Fact>
    Public Sub GetPedSeatFindsTheSeat()
        Dim car As New Vehicle, ped As New Ped
        ' A ped in no vehicle has no seat.
        Assert.Equal(VehicleSeat.None, helpers.getPedSeat(ped))
        ped.CurrentVehicle = car
        For Each seat As VehicleSeat In {VehicleSeat.Driver, VehicleSeat.LeftRear, VehicleSeat.RightFront, VehicleSeat.RightRear}
            ' The seats are cleared on each pass, so the ped sits in exactly one seat and the seat
            ' found can only be that one.
            car.Seats.Clear()
            car.Seats(seat) = ped
            Assert.Equal(seat, helpers.getPedSeat(ped))
        Next
    End Sub

    <Fact>
    Public Sub GameCameraIsAskedOnceThenKept()
        Dim cam As New Camera
        ' The handler answers through the call's first argument, writing its Value as an out
        ' parameter, the way the game hands back its camera.
        Native.Function.Handlers("GET_GAME_CAM") = Function(a)
                                                       a(0).Value = cam
                                                       Return True
                                                   End Function
        Assert.Same(cam, helpers.game_camera())
        Assert.Same(cam, helpers.game_camera())
        ' Only one GET_GAME_CAM call across both requests shows that the camera is fetched once
        ' and then kept.
        Assert.Single(Calls("GET_GAME_CAM"))
    End Sub

    <Fact>
    Public Sub ObjectCollisionsAreReadAndClearedByRecording()
        Dim o As GTA.Object = World.CreateObject("box", Vector3.Zero)
        SomeNativeCalls.object_setRecordCollisions(o, True)
        ' HasCollided is set as the game would set it after a hit while recording is on.
        o.HasCollided = True
        Assert.True(SomeNativeCalls.object_hasCollided(o))
        SomeNativeCalls.object_setRecordCollisions(o, False)
        ' With recording turned off the helper reports no collision, even though the flag is still
        ' set.
        Assert.False(SomeNativeCalls.object_hasCollided(o))
    End Sub

    <Fact>
    Public Sub NoLongerNeededSafelyClearsTheReference()
        Dim ped As New Ped
        Dim ref As Object = ped
        helpers.NoLongerNeededSafely(ref)
        ' The reference is cleared to Nothing, so the method takes it by reference.
        Assert.Null(ref)
        ' For a ped, NoLongerNeeded is called on it before the reference is dropped.
        Assert.True(ped.NoLongerNeededCalled)
        ref = "no such method"
        ' A value without such a method causes no exception and is still cleared.
        helpers.NoLongerNeededSafely(ref)
        Assert.Null(ref)
    End Sub

    <Fact>
    Public Sub SoundsAndEffectsPassTheirArguments()
        Dim ped As New Ped, car As New Vehicle, o As New GTA.Object, pos As New Vector3(1, 2, 3), rot As New Vector3(4, 5, 6)
        Dim id As Integer = SomeNativeCalls.getSoundID()
        SomeNativeCalls.playSound("a", id)
        SomeNativeCalls.playSoundFromPos("b", pos)
        SomeNativeCalls.playSoundFromObject("c", o)
        SomeNativeCalls.playSoundFromPed("d", ped)
        SomeNativeCalls.playSoundFromVehicle("e", car)
        SomeNativeCalls.stopSound(id)
        ' playSound sends the sound id it was given, then the name.
        Assert.Equal({id, "a"}, Calls("PLAY_SOUND").Single())
        ' The position and entity variants send -1 in place of an id, and a position is split into
        ' its three Single parts.
        Assert.Equal({-1, "b", 1.0F, 2.0F, 3.0F}, Calls("PLAY_SOUND_FROM_POSITION").Single())
        Assert.Equal({-1, "c", o}, Calls("PLAY_SOUND_FROM_OBJECT").Single())
        Assert.Equal({-1, "d", ped}, Calls("PLAY_SOUND_FROM_PED").Single())
        Assert.Equal({-1, "e", car}, Calls("PLAY_SOUND_FROM_VEHICLE").Single())
        Assert.Equal(id, Calls("STOP_SOUND").Single()(0))

        ' The five start variants each return a handle, and all five are expected to differ.
        Dim started As Integer() = {SomeNativeCalls.startPTFX("fx", pos, rot), SomeNativeCalls.startPTFXOnPed("fx", ped, pos, rot), SomeNativeCalls.startPTFXOnPedBone("fx", ped, Bone.Head, pos, rot, 2), SomeNativeCalls.startPTFXOnObject("fx", o, pos, rot), SomeNativeCalls.startPTFXOnVehicle("fx", car, pos, rot)}
        Assert.Equal(5, started.Distinct().Count())
        ' On a bone the order is name, ped, the offset, the rotation, the bone, and then the scale
        ' widened to Double.
        Assert.Equal({"fx", ped, 1.0F, 2.0F, 3.0F, 4.0F, 5.0F, 6.0F, Bone.Head, 2.0}, Calls("START_PTFX_ON_PED_BONE").Single())
        SomeNativeCalls.triggerPTFX("t", pos, rot)
        SomeNativeCalls.triggerPTFXOnPed("t", ped, pos, rot)
        SomeNativeCalls.triggerPTFXOnPedBone("t", ped, Bone.Head, pos, rot)
        SomeNativeCalls.triggerPTFXOnObject("t", o, pos, rot)
        SomeNativeCalls.triggerPTFXOnVehicle("t", car, pos, rot)
        ' The bone-trigger variant keeps the bone as its ninth argument, after the name, the ped
        ' and the six Single parts.
        Assert.Equal(Bone.Head, Calls("TRIGGER_PTFX_ON_PED_BONE").Single()(8))
        SomeNativeCalls.updatePTFX(started(0), rot, pos)
        SomeNativeCalls.stopPTFX(started(0))
        ' updatePTFX was called with rot before pos, and the native receives the parts in that
        ' same order: rotation 4, 5, 6, then offset 1, 2, 3.
        Assert.Equal(New Object() {started(0), 4.0F, 5.0F, 6.0F, 1.0F, 2.0F, 3.0F}, Calls("UPDATE_PTFX_OFFSETS").Single())
        Assert.Equal(started(0), Calls("STOP_PTFX").Single()(0))
        ' Each of the five trigger variants logs one call whose name starts with TRIGGER_PTFX.
        Assert.Equal(5, Logged().Where(Function(l) l.StartsWith("TRIGGER_PTFX")).Count())
    End Sub

    <Fact>
    Public Sub AnimationsPlayOnceTheirSetIsLoaded()
        Dim ped As New Ped, walk As New AnimationSet("walk")
        ' Playing fails while the animation set has not been loaded.
        Assert.False(helpers.securePlayAnim(ped, walk, "run", 1))
        ' With the default handlers, loading succeeds at once and then lets the same animation
        ' play.
        Assert.True(helpers.loadAnimSet("walk"))
        Assert.True(helpers.securePlayAnim(ped, walk, "run", 1))
        Native.Function.Handlers("HAVE_ANIMS_LOADED") = Function(a) False
        ' When the game never reports the set as loaded, loading gives False.
        Assert.False(helpers.loadAnimSet("swim", 50))
        helpers.setAnimPercent(ped, "walk", "run", 0.5)
        helpers.setAnimSpeed(ped, "walk", "run", 2)
        helpers.setAllAnimsSpeed(ped, 3)
        ' Percent and speed are passed as Doubles, so the integer speeds 2 and 3 arrive widened to
        ' 2.0 and 3.0.
        Assert.Equal({ped, "walk", "run", 0.5}, Calls("SET_CHAR_ANIM_CURRENT_TIME").Single())
        Assert.Equal({ped, "walk", "run", 2.0}, Calls("SET_CHAR_ANIM_SPEED").Single())
        Assert.Equal({ped, 3.0}, Calls("SET_CHAR_ALL_ANIMS_SPEED").Single())
    End Sub

    <Fact>
    Public Sub CoronaCheckpointAndCollisionsPassTheirArguments()
        Dim car As New Vehicle, ped As New Ped
        ' The corona is logged as draw_corona, which Calls matches whatever its case. Its
        ' arguments are the Single position, the size as a Double, two zeros, then the last three
        ' numbers as Shorts.
        helpers.drawCorona(New Vector3(1, 2, 3), 4, 5, 6, 7)
        ' drawCheckpoint uses the alpha variant of the native, and its four trailing numbers also
        ' arrive as Shorts.
        SomeNativeCalls.drawCheckpoint(New Vector3(1, 2, 3), 4, 5, 6, 7, 8)
        helpers.setCarCollision(car, False)
        helpers.setPedCollision(ped, True)
        Assert.Equal(New Object() {1.0F, 2.0F, 3.0F, 4.0, 0, 0, 5S, 6S, 7S}, Calls("draw_corona").Single())
        Assert.Equal(New Object() {1.0F, 2.0F, 3.0F, 4.0, 5S, 6S, 7S, 8S}, Calls("DRAW_CHECKPOINT_WITH_ALPHA").Single())
        Assert.Equal({car, False}, Calls("set_car_collision").Single())
        Assert.Equal({ped, True}, Calls("SET_CHAR_COLLISION").Single())
    End Sub

    <Fact>
    Public Sub TargetHudCreatesItsObjectThenCirclesThePedsHead()
        Dim ped As New Ped With {.Position = New Vector3(0, 50, 0)}
        ' The first call only creates the cj_dart_1 object the HUD uses and draws no corona.
        helpers.drawTargetHUD(ped, Nothing, 255, 0, 0)
        Assert.Equal("cj_dart_1", World.Objects.Single().Model)
        Assert.Empty(Calls("draw_corona"))
        helpers.drawTargetHUD(ped, Nothing, 255, 0, 0)
        Dim head As Vector3 = ped.GetBonePosition(Bone.Head)
        ' Calls matches whole names, so DRAW_CHECKPOINT_WITH_ALPHA calls are not counted here.
        Dim markers As List(Of Object()) = Calls("DRAW_CHECKPOINT")
        Assert.Equal(4, markers.Count)
        ' Each of the four markers sits 0.25 from the head bone and has 0.5 as its fourth
        ' argument.
        Assert.True(markers.All(Function(m) Math.Abs(New Vector3(m(0), m(1), m(2)).DistanceTo(head) - 0.25) < 0.001 AndAlso Math.Abs(m(3) - 0.5) < 0.001))
        Assert.Equal(4, Calls("draw_corona").Count)
    End Sub

    <Fact>
    Public Sub TargetHudMarksAVehicleAndItsCentre()
        Dim car As New Vehicle With {.Position = New Vector3(0, 20, 0)}
        helpers.drawTargetHUD(Nothing, car, 0, 255, 0)
        helpers.drawTargetHUD(Nothing, car, 0, 255, 0)
        ' Across both calls five markers are logged: the first at the car's position, and the
        ' other four on a circle of radius 2 around it.
        Dim markers As List(Of Vector3) = Calls("DRAW_CHECKPOINT").Select(Function(m) New Vector3(m(0), m(1), m(2))).ToList()
        Assert.Equal(5, markers.Count)
        Assert.Equal(car.Position, markers(0))
        Assert.True(markers.Skip(1).All(Function(m) Math.Abs(m.DistanceTo(car.Position) - 2) < 0.001))
    End Sub

    <Fact>
    Public Sub ChangeWantedLevelRaisesTheMaximumAndIsReadBack()
        ' The maximum starts at 2, so asking for 4 must raise it first.
        Native.Function.MaxWantedLevel = 2
        helpers.changeWantedLevel(4)
        Assert.Equal(4, Calls("SET_MAX_WANTED_LEVEL").Single()(0))
        Assert.Equal(4, helpers.getWantedLevel())
        ' Without the second argument, a lower level does not replace the current one, so 4 stays.
        helpers.changeWantedLevel(1)
        Assert.Equal(4, helpers.getWantedLevel())
        ' Passing False lets the level drop to 1.
        helpers.changeWantedLevel(1, False)
        Assert.Equal(1, helpers.getWantedLevel())
        ' The maximum is raised only once, because asking for 1 never needs it raised.
        Assert.Single(Calls("SET_MAX_WANTED_LEVEL"))
    End Sub

    <Fact>
    Public Sub RadarPosIsTheViewportCentreInPixelsAndKept()
        ' At the reset 1680x1050 resolution the radar sits at 168, 924, which is one tenth of the
        ' width and 0.88 of the height.
        Dim radar As Vector3 = helpers.getRadarPos()
        Assert.Equal({168.0, 924.0}, {Math.Round(radar.X, 3), Math.Round(radar.Y, 3)})
        ' The log is cleared so the next call can be checked for any native call at all.
        Native.Function.Log.Clear()
        helpers.getRadarPos()
        ' No call is logged, so the position is kept after the first call.
        Assert.Empty(Native.Function.Log)
    End Sub

    <Fact>
    Public Sub CoordToScreenAsksTheGameViewport()
        ' The handler plays the game's projection: it writes ten times the X into the fifth
        ' argument and 0.25 into the sixth. It reports success only when the fourth argument is 1.
        Native.Function.Handlers("GET_VIEWPORT_POSITION_OF_COORD") = Function(a)
                                                                          a(4).Value = CSng(a(0) * 10)
                                                                          a(5).Value = 0.25F
                                                                          Return a(3) = 1
                                                                      End Function
        Dim screen As Vector2 = helpers.CoordToScreen(New Vector3(0.5, 0, 0))
        ' An X of 0.5 gives 5 and the Y is 0.25, so CoordToScreen reads its result from those two
        ' out arguments.
        Assert.Equal({5.0F, 0.25F}, {screen.X, screen.Y})
    End Sub

    <Fact>
    Public Sub CoordIsVisibleWhenTheGameSaysOrWithinSixtyDegrees()
        ' A point straight ahead on the Y axis counts as visible.
        Assert.True(helpers.isCoordVisible(New Vector3(0, 10, 0)))
        ' (7.6, 6.4) lies about 49.9 degrees off the Y axis, since atan(7.6 / 6.4) is about 49.9,
        ' which is inside the 60-degree limit.
        Assert.True(helpers.isCoordVisible(New Vector3(7.6, 6.4, 0)))
        ' (10, 0) lies 90 degrees off, so without the game's word it is not visible.
        Assert.False(helpers.isCoordVisible(New Vector3(10, 0, 0)))
        ' Once the game reports the sphere as visible, the angle no longer matters.
        Native.Function.Handlers("CAM_IS_SPHERE_VISIBLE") = Function(a) True
        Assert.True(helpers.isCoordVisible(New Vector3(10, 0, 0)))
    End Sub

    <Fact>
    Public Sub ScarePedsSendsCopsDriversAndWalkersEachOnceASecond()
        Dim cop As New Ped With {.PedType = PedType.Cop}, walker As New Ped, driver As New Ped, passenger As New Ped, dead As New Ped With {.Health = 0}, mission As New Ped With {.isRequiredForMission = True}
        Dim car As New Vehicle
        car.Seats(VehicleSeat.Driver) = driver
        car.Seats(VehicleSeat.RightFront) = passenger
        driver.CurrentVehicle = car : passenger.CurrentVehicle = car
        World.Peds.AddRange({Game.LocalPlayer.Character, cop, walker, driver, passenger, dead, mission})
        ' This first call comes before the wait has elapsed, so no ped is scared.
        helpers.scarePeds(Vector3.Zero, 10, 2)
        Assert.Empty(helpers.scaredPedsList)
        ' Moving the next allowed time two seconds into the past lets the following call act.
        helpers.timeWaitScarePedsAgain = Now.AddSeconds(-2)
        helpers.scarePeds(Vector3.Zero, 10, 2)
        ' Drivers are sent cruising with their vehicle, and peds on foot flee from the local
        ' player.
        Assert.Equal({"CruiseWithVehicle"}, driver.Task.Given)
        Assert.Equal({"FleeFromChar"}, walker.Task.Given)
        Assert.Same(Game.LocalPlayer, walker.Task.FleeFrom)
        ' Passengers, dead peds, mission peds, the player's own character and the cop get no task.
        Assert.True({passenger, dead, mission, Game.LocalPlayer.Character, cop}.All(Function(p) p.Task.Given.Count = 0))
        ' The third argument, 2, becomes the wanted level.
        Assert.Equal(2, helpers.getWantedLevel())
        helpers.timeWaitScarePedsAgain = Now.AddSeconds(-2)
        helpers.scarePeds(Vector3.Zero, 10, 2)
        ' A ped already in scaredPedsList is not given a second task.
        Assert.Single(walker.Task.Given)
        ' Two ALTER_WANTED_LEVEL_NO_DROP calls are logged over the three scarePeds calls.
        Assert.Equal(2, Calls("ALTER_WANTED_LEVEL_NO_DROP").Count)
    End Sub

    <Fact>
    Public Sub ScarePedsAuxFleesFromTheAttackerAndSparesPlayers()
        Dim attacker As New Ped, walker As New Ped, controlled As New Ped With {.ControllingPlayer = New Player}
        World.Peds.AddRange({attacker, walker, controlled})
        ' The aux routine has its own timer and list, separate from those of scarePeds.
        helpers.timeWaitScarePedsAuxAgain = Now.AddSeconds(-2)
        helpers.scarePedsAux(Vector3.Zero, 10, 0, attacker)
        ' Peds flee from the given attacker rather than from the player.
        Assert.Same(attacker, walker.Task.FleeFrom)
        Assert.Empty(attacker.Task.Given)
        ' The attacker itself and a ped with a controlling player are left alone.
        Assert.Empty(controlled.Task.Given)
        ' Only the walker is recorded as scared.
        Assert.Equal({walker}, helpers.scaredPedsAuxList)
    End Sub
End Class
