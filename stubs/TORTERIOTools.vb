' Replacement of the maker's library TORTERIO.TORTERIOTools: messages and 2D geometry.
Namespace TORTERIO.TORTERIOTools
    Public Module TORTERIOMessaging
        Public Enum MsgTypes
            Err_Standard
            Err_Important2
            AllErrorTypes
        End Enum

        ''' <summary>Prints the text and the exception's message.</summary>
        Public Sub MessageAdd2(text As String, ex As Exception, type As MsgTypes, Optional showMessageBox As Boolean = False, Optional owner As Object = Nothing)
            Console.WriteLine(text & If(ex Is Nothing, "", ": " & ex.Message))
        End Sub
    End Module

    Public Module mmath
        ''' <summary>Even-odd test of the point against the closed polygon.</summary>
        Public Function PointInArea(pt As Point3d, area As Point2dCollection) As Boolean
            Dim inside As Boolean = False
            Dim j As Integer = area.Count - 1
            For i As Integer = 0 To area.Count - 1
                Dim a As Point2d = area(i), b As Point2d = area(j)
                If (a.Y > pt.Y) <> (b.Y > pt.Y) AndAlso pt.X < (b.X - a.X) * (pt.Y - a.Y) / (b.Y - a.Y) + a.X Then inside = Not inside
                j = i
            Next
            Return inside
        End Function

        Public Function GetDist2d(p1 As Point3d, p2 As Point3d) As Double
            Return Math.Sqrt((p1.X - p2.X) ^ 2 + (p1.Y - p2.Y) ^ 2)
        End Function
    End Module
End Namespace
