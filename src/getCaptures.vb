Partial Public Class session_TruTest

    ''' <summary>
    ''' Takes a record line apart with the regex: the weight, read the same in every culture,
    ''' and the tag from MID and EID. The regex has no index, unit or time group, so the index
    ''' is -1, the unit stays as it was and the time stamp is the time of reading.
    ''' </summary>
    ''' <returns>False when the line does not match or its weight is not a number</returns>
    Public Function getCaptures(ByVal strLine As String, ByVal objRegEx As Regex, ByRef strEid As String, ByRef intIndex As Integer, ByRef sngWeight As Single, ByRef strUnit As String, ByRef dtmTimeStamp As DateTime) As Boolean
        Dim objMatch As Match = objRegEx.Match(strLine)

        If Not objMatch.Success Then Return False
        If Not Single.TryParse(objMatch.Groups("WEIGHT").Value, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, sngWeight) Then Return False

        strEid = objMatch.Groups("MID").Value & " " & objMatch.Groups("EID").Value
        intIndex = -1
        dtmTimeStamp = Now
        Return True
    End Function

End Class
