''' <summary>
''' As a value type, assigning this structure or passing it ByVal copies all of its fields, so
''' changes made to the copy are not seen by the caller.
''' </summary>
Public Structure LRparms
    ''' <summary>
    ''' Dim inside a Structure declares a Public field, so every field here can be read and written
    ''' by any code.
    ''' </summary>
    Dim freq As Double
    Dim SurfaceRefractivity As Double
    Dim epsilon As Double
    Dim sigma As Double
    Dim polarization As Integer
    Dim climate As Integer
    Dim mdvar As Integer
    Dim HeightGain1 As Double
    Dim HeightGain2 As Double
    Dim time As Double
    Dim location As Double
    Dim situation As Double
    Dim IFmode As Integer
    Dim minrange As Integer
    Dim pathloss As Double
    Dim EffectiveHeight1 As Double
    Dim EffectiveHeight2 As Double
    Dim HorizonDistance1 As Double
    Dim HorizonDistance2 As Double
    Dim HorizonAngle1 As Double
    Dim HorizonAngle2 As Double
    Dim EarthCurvature As Double
    Dim fspace As Double
    Dim aref As Double
    Dim Rflex As Double
    Dim urban As Double
    Dim forest As Double
    Dim WeatherFlag As Integer
    Dim los As Integer
    Dim scat As Integer
    Dim lvar As Integer
End Structure
