' Stand-in for SlimDX: the result codes and the 2D maths that src/ calls, nothing more.

''' <summary>The outcome of a call, compared with = to the codes in Direct3D9.ResultCode.</summary>
Public Structure Result
    Friend Code As Integer

    Friend Sub New(ByVal code As Integer)
        Me.Code = code
    End Sub

    Public Shared Operator =(ByVal a As Result, ByVal b As Result) As Boolean
        Return a.Code = b.Code
    End Operator

    Public Shared Operator <>(ByVal a As Result, ByVal b As Result) As Boolean
        Return a.Code <> b.Code
    End Operator
End Structure

Public Enum ResultWatchFlags
    AlwaysIgnore
End Enum

Public NotInheritable Class Configuration
    ''' <summary>
    ''' Chooses which failure codes raise exceptions. The stand-in never fails a call, so there is
    ''' nothing to watch.
    ''' </summary>
    Public Shared Sub AddResultWatch(ByVal result As Result, ByVal flags As ResultWatchFlags)
    End Sub
End Class

Public Structure Vector2
    Public X As Single
    Public Y As Single

    Public Sub New(ByVal x As Single, ByVal y As Single)
        Me.X = x
        Me.Y = y
    End Sub
End Structure

Public Structure Vector3
    Public X As Single
    Public Y As Single
    Public Z As Single

    Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
End Structure

''' <summary>A 2D transform: M11 and M22 scale, M41 and M42 translate.</summary>
Public Structure Matrix
    Public M11 As Single
    Public M22 As Single
    Public M41 As Single
    Public M42 As Single

    ''' <summary>Scales about scalingCenter, then translates. The callers never rotate.</summary>
    Public Shared Function Transformation2D(ByVal scalingCenter As Vector2, ByVal scalingRotation As Single, _
                                            ByVal scaling As Vector2, ByVal rotationCenter As Vector2, _
                                            ByVal rotation As Single, ByVal translation As Vector2) As Matrix
        Dim m As Matrix
        m.M11 = scaling.X
        m.M22 = scaling.Y
        m.M41 = scalingCenter.X * (1 - scaling.X) + translation.X
        m.M42 = scalingCenter.Y * (1 - scaling.Y) + translation.Y
        Return m
    End Function
End Structure
