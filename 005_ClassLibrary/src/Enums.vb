''' <summary>
''' Enumerations shared by the chart settings, trace storage and Modbus code. The order of
''' TraceNames fixes the list indexes in TraceData and the row order of the default trace table.
''' </summary>
Public Enum ComLink
    Usb
    Tcp
End Enum

Public Enum TraceNames
    Ch1
    Ch2
    Ch3
    Ch4
    Ch5
    Ch6
    Temp
    RH
    CO2
    TVOC
End Enum

Public Enum TemperatureUnits
    Fahrenheit
    Celsius
End Enum

Public Enum CountUnits
    RawCounts
    CountPerCubicFoot
    CountsPerCubicMeter
    PM
End Enum

Public Enum TraceAxis
    None
    Left
    Right
End Enum

Public Enum TraceSymbolType
    Square
    Diamond
    Triangle
    Circle
    XCross
    Plus
    Star
    TriangleDown
    HDash
    VDash
    UserDefined
    None
End Enum

Public Enum mbRegisters
    SamplingStartStop = 5000
    ''' <summary>
    ''' With no explicit values, SamplingStatus, SamplingCycleCnt and SamplingDelayTime take 5001,
    ''' 5002 and 5003.
    ''' </summary>
    SamplingStatus
    SamplingCycleCnt
    SamplingDelayTime
    SamplingSamplingTime = 5005
    SamplingHoldTime = 5007
    RecordCount = 8000
    RecordToRead = 8002
    Temp = 9079
    Rh = 9080
    Bp = 9081
    Co2 = 9083
    Tvoc = 9084
    SumCounts = 11100
    SumCountsFt3 = 11300
    SumCountsM3 = 11500
    PM = 11700
End Enum
