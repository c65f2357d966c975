''' <summary>
''' Declares entry points in the native R1-Functions.dll so managed code can call them directly. The
''' declarations cover image-to-template extraction, template matching and image comparison. Each
''' call sends byte arrays together with an explicit length argument, and receives sizes or scores
''' through ByRef integers.
''' </summary>
Module R1Functions
    Public Declare Sub R1Function_Initialize Lib "R1-Functions.dll" ()
    Public Declare Function R1Function_TemplateSize Lib "R1-Functions.dll" () As Integer
    Public Declare Sub R1Function_GetLastError Lib "R1-Functions.dll" (ByVal ErrMsg As String, ByVal ErrMsgLen As Integer)
    ''' <summary>
    ''' Because templateSize is ByRef, the native call can write a value back into the caller's
    ''' variable, separately from the Integer it returns.
    ''' </summary>
    Public Declare Function R1Function_Extract Lib "R1-Functions.dll" (ByVal image() As Byte, ByVal imageLen As Integer, ByVal template() As Byte, ByRef templateSize As Integer) As Integer
    Public Declare Function R1Function_ExtractWithEyes Lib "R1-Functions.dll" (ByVal image() As Byte, ByVal imageLen As Integer, ByVal template() As Byte, ByRef templateSize As Integer, ByVal leftEyeX As Integer, ByVal leftEyeY As Integer, ByVal rightEyeX As Integer, ByVal rightEyeY As Integer) As Integer
    Public Declare Function R1Function_ResetMatcher Lib "R1-Functions.dll" (ByVal template() As Byte, ByVal templateSize As Integer) As Integer
    Public Declare Function R1Function_MatchNext Lib "R1-Functions.dll" (ByVal template() As Byte, ByVal templateSize As Integer, ByRef score As Integer) As Integer
    ''' <summary>
    ''' Each image carries its own length argument. The score comes back through the ByRef parameter
    ''' rather than the return value.
    ''' </summary>
    Public Declare Function R1Function_Compare Lib "R1-Functions.dll" (ByVal image1() As Byte, ByVal imageLen1 As Integer, ByVal image2 As Byte(), ByVal imageLen2 As Integer, ByRef score As Integer) As Integer
End Module
