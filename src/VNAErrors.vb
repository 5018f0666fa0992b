''' <summary>
''' Status codes returned by LoadCalibration, GetSParameters, AddTrace, SelectTrace and
''' GetTraceData; NoError is zero, the default of an unset value.
''' </summary>
Public Enum VNAErrors
    NoError = 0
    TraceOverflow = 1
    BadRegExMatch = 2
    ''' <summary>
    ''' No member carries 3, so that number has no name here.
    ''' </summary>
    InvalidPortSpecified = 4
    InvalidNumberOfPorts = 5
    TraceDataFailure = 6

    NoMeasurementNameSpecified = 7
    NoMeasurementParameterSpecified = 8
    MeasurementNameNotFoundOnVNA = 9
    InvalidEquationString = 10
    ECalVNAPortNotConnected = 11
    ECalErrorECalNotConnected = 12
    TraceDoesNotExist = 13

    PathLengthTooLong = 14
    InvalidCalibrationName = 15
    UnknownDataFormat = 16
    CatalogEmpty = 17
    CalibrationNotFound = 18

    InvalidMeasurementParameter = 19
    BalancedModeDoesNotExist = 20
    MeasurementNameNotUnique = 21

    StimulusTypeDoesNotExist = 22
    AsciiToDoubleConversionFailed = 23


    InvalidDirectory = 24
    CalibrationNotDeleted = 25


    ''' <summary>
    ''' This is the only code outside the run from 0 to 25.
    ''' </summary>
    UndefinedError = 99
End Enum
