Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography
Imports System.Windows.Forms
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Permissions
Imports System.Numerics
Imports System.Net.Sockets

Imports System.Windows.Forms.DataVisualization.Charting
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.ComTypes

Imports System.Reflection.MethodInfo

Imports ILNumerics
Imports System.Web
Imports System.Net.NetworkInformation
Imports System.Data.SqlClient

'예외처리
Public Enum WaveformErrors
    ''' <summary>
    ''' NoError is zero, which is also the default value of an unassigned WaveformErrors
    ''' variable, so a field never set reads as success.
    ''' </summary>
    NoError = 0
    '예외처리
    OutOfRange = 1
    XMinOutofRange = 2
    XMaxOutofRange = 3
    ''' <summary>
    ''' Codes 2 through 7 separate which bound of an X or index range failed, so a bad minimum,
    ''' a bad maximum and a reversed pair can be told apart.
    ''' </summary>
    XMinGreaterXMax = 4
    IndexMinOutofRange = 5
    IndexMaxOutofRange = 6
    IndexMinGreaterIndexMax = 7
    Complex = 8
    NotComplex = 9
    XDataIncompatible = 10
    InvalidNumPoints = 11
    InvalidName = 12
    IncompatibleRealImagException = 13
    SParameterMissing = 14
    WindowNumPointsLow = 15
    InvalidNumBalancedPorts = 16
    InvalidFileData = 17
    WidthTooLarge = 18
    WidthMustBePositive = 19
    PercentOutOfRange = 20
    VoltageTooLarge = 21
    WaveformCollectionEmpty = 22
    PortDoesNotExist = 23
    InsufficientWritePermissions = 24
    InvalidFrequencyStart = 25
    YDataIncompatible = 26
End Enum
