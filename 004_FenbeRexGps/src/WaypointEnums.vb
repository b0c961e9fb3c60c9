' The Garmin waypoint tables: colors, display modes and symbols as the Garmin device interface
' specification numbers them. Device.GetColors, GetDisplayModes and GetSymbols list their
' names; Waypoint turns the numbers a device sends into these names.

''' <summary>D107 waypoint colors.</summary>
Public Enum WaypointColor107
    [Default] = 0
    Red = 1
    Green = 2
    Blue = 3
End Enum

''' <summary>D108 waypoint colors.</summary>
Public Enum WaypointColor108
    Black = 0
    DarkRed = 1
    DarkGreen = 2
    DarkYellow = 3
    DarkBlue = 4
    DarkMagenta = 5
    DarkCyan = 6
    LightGray = 7
    DarkGray = 8
    Red = 9
    Green = 10
    Yellow = 11
    Blue = 12
    Magenta = 13
    Cyan = 14
    White = 15
    [Default] = 255
End Enum

''' <summary>D109 waypoint colors (bits 0 to 4 of the display byte).</summary>
Public Enum WaypointColor109
    Black = 0
    DarkRed = 1
    DarkGreen = 2
    DarkYellow = 3
    DarkBlue = 4
    DarkMagenta = 5
    DarkCyan = 6
    LightGray = 7
    DarkGray = 8
    Red = 9
    Green = 10
    Yellow = 11
    Blue = 12
    Magenta = 13
    Cyan = 14
    White = 15
    [Default] = 31
End Enum

''' <summary>D103 display modes, also used by D107, D108 and D109.</summary>
Public Enum WaypointSymbolDisplayMode103
    SymbolAndName = 0
    SymbolOnly = 1
    SymbolAndComment = 2
End Enum

''' <summary>D103 and D107 symbols.</summary>
Public Enum WaypointSymbolGarmin103
    Dot = 0
    House = 1
    Gas = 2
    Car = 3
    Fish = 4
    Boat = 5
    Anchor = 6
    Wreck = 7
    [Exit] = 8
    Skull = 9
    Flag = 10
    Camp = 11
    CircleX = 12
    Deer = 13
    FirstAid = 14
    BackTrack = 15
End Enum

''' <summary>D101 symbols: the marine symbols of the 16-bit table, which fit in one byte.</summary>
Public Enum WaypointSymbolGarmin8Bit
    Anchor = 0
    Bell = 1
    DiamondGreen = 2
    DiamondRed = 3
    Diver1 = 4
    Diver2 = 5
    Dollar = 6
    Fish = 7
    Fuel = 8
    Horn = 9
    House = 10
    Knife = 11
    Light = 12
    Mug = 13
    Skull = 14
    SquareGreen = 15
    SquareRed = 16
    WhiteBuoy = 17
    WaypointDot = 18
    Wreck = 19
    Null = 20
    ManOverboard = 21
End Enum

''' <summary>D102, D104 to D106, D108 and D109 symbols: the marine and the first land symbols.</summary>
Public Enum WaypointSymbolGarmin16Bit
    Anchor = 0
    Bell = 1
    DiamondGreen = 2
    DiamondRed = 3
    Diver1 = 4
    Diver2 = 5
    Dollar = 6
    Fish = 7
    Fuel = 8
    Horn = 9
    House = 10
    Knife = 11
    Light = 12
    Mug = 13
    Skull = 14
    SquareGreen = 15
    SquareRed = 16
    WhiteBuoy = 17
    WaypointDot = 18
    Wreck = 19
    Null = 20
    ManOverboard = 21
    BoatRamp = 150
    Campground = 151
    Restrooms = 152
    Showers = 153
    DrinkingWater = 154
    Telephone = 155
    FirstAid = 156
    Information = 157
    Parking = 158
    Park = 159
    Picnic = 160
    Scenic = 161
    Skiing = 162
    Swimming = 163
    Dam = 164
    ControlledArea = 165
    Danger = 166
    RestrictedArea = 167
    Null2 = 168
    Ball = 169
    Car = 170
    Deer = 171
    ShoppingCart = 172
    Lodging = 173
    Mine = 174
    TrailHead = 175
    TruckStop = 176
    UserExit = 177
    Flag = 178
    CircleX = 179
End Enum
