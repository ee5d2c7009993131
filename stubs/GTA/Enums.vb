' Stand-in for the game's script API (namespace GTA): the enumerations the library names, with only
' the members it uses, and the defaults a ped's type and a font's effect start from.

Namespace GTA

    ''' <summary>
    ''' Holds only Head; the game's bone enumeration names many more bones.
    ''' </summary>
    Public Enum Bone
        Head = 1
    End Enum

    Public Enum VehicleSeat
        None = -3
        Driver = -1
        RightFront = 0
        LeftRear = 1
        RightRear = 2
    End Enum

    Public Enum PedType
        CivMale
        Cop
    End Enum

    Public Enum AnimationFlags
        None = 0
    End Enum

    ''' <summary>
    ''' Only Rocket is defined here; the game knows many more explosion types.
    ''' </summary>
    Public Enum ExplosionType
        Rocket
    End Enum

    Public Enum FontScaling
        Pixel
        FontSize
    End Enum

    Public Enum FontEffect
        None
        Shadow
        Border
    End Enum

    ' The menu asks for 4: text against the right edge of the given rectangle.
    Public Enum TextAlignment
        Center = 1
        Right = 4
    End Enum

    Public Enum ColorIndex
        AgateGreen
        AlabasterSolid
        AntelopeBeige
        AnthraciteGrayPoly
        ArcticPearl
        ArcticWhite
        AscotGray
        BisqueFrostPoly
        BistonBrownPoly
        Black
        BlackPoly
        BlazeRed
        Blue
        BrightBluePoly
        BrightBluePoly2
        BrightBluePoly3
        BrightRed
        BrightRed2
        BrilliantRedPoly
        BrilliantRedPoly2
        CabernetRedPoly
        CherryRed
        ClassicRed
        ClearCrystalBlueFrostPoly
        ConcordBluePoly
        CopperBeige
        CrystalBluePoly
        CurrantBluePoly
        CurrantRedPoly
        CurrantRedSolid
        DarkBeechwoodPoly
        DarkGreenPoly
        DarkSablePoly
        DarkSapphireBluePoly
        DarkTitaniumPoly
        DeepJewelGreen
        DesertRed
        DesertRed2
        DesertTaupePoly
        DiamondBluePoly
        ElectricCurrantRedPoly
        Flax
        FormulaRed
        FrostWhite
        GarnetRedPoly
        GracefulRedMica
        GrayPoly
        Green
        Green2
        GunMetalPoly
        HarborBluePoly
        HoneyBeigePoly
        Hoods
        JasperGreenPoly
        LammyOrange
        LammyYellow
        LightBeechwoodPoly
        LightBlueGrey
        LightChampagnePoly
        LightCrystalBluePoly
        LightDriftwoodPoly
        LightIvory
        LightSapphireBluePoly
        LightSapphireBluePoly2
        LightTitaniumPoly
        MalachitePoly
        MarinerBlue
        MediumBeechwoodPoly
        MediumCabernetSolid
        MediumFlax
        MediumGarnetRedPoly
        MediumGrayPoly
        MediumGrayPoly2
        MediumMauiBluePoly
        MediumRedSolid
        MediumSandalwoodPoly
        MediumSapphireBlueFiremist
        MediumSapphireBluePoly
        MellowBurgundy
        MidnightBlue
        NassauBluePoly
        NauticalBluePoly
        OxfordWhiteSolid
        PastelAlabaster
        PastelAlabasterSolid
        PetrolBlueGreenPoly
        PewterGrayPoly
        PoliceCarBlue
        PoliceWhite
        PorcelainSilverPoly
        PuebloBeige
        RaceYellowSolid
        RioRed
        SandalwoodFrostPoly
        SaxonyBluePoly
        SeafoamPoly
        SeafoamPoly2
        SecuricorDarkGreen
        SecuricorDarkGreen2
        SecuricorLightGray
        ShadowSilverPoly
        SilverPoly
        SilverStonePoly
        SilverStonePoly2
        SlateGray
        SmokeSilverPoly
        SpinnakerBlueSolid
        SteelBluePoly
        SteelGrayPoly
        SteelGrayPoly2
        StrikingBlue
        SurfBlue
        TaxiYellow
        TaxiYellow2
        TempleCurtainPurple
        TitaniumFrostPoly
        TorchRed
        TorinoRedPearl
        TurismoRed
        TwilightBluePoly
        TwilightBluePoly2
        UltraBluePoly
        VermilionSolid
        VeryRed
        VeryWhite
    End Enum

End Namespace
