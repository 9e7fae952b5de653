Namespace CBoxToolsCAD
    Public Module CBoxToolsCADLayers
        ''' <summary>Creates the layer when it is missing; returns its id.</summary>
        Public Function createLayer(ByVal ta As Transaction, ByVal db As Database, ByVal name As String, ByVal showMessage As Boolean) As ObjectId
            Return TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.createLayer(ta, db, name, 7, -1, -3, "", True, showMessage, 0)
        End Function
    End Module

    Public Class CBoxConstants
        ''' <summary>Group name per LanguageCodeAsInt: German, English.</summary>
        Public Shared ReadOnly CBoxGroupName_CADXREF() As String = {"CAD - XRef", "CAD - XRef"}
        ''' <summary>Characters AutoCAD forbids in layer and block names.</summary>
        Public Const DisallowedCharForNAMES As String = "<>/\"":;?*|=`"
    End Class
End Namespace
