''' <summary>
''' Helpers for the HEC-DSS export: file names and DSS path parts.
''' </summary>
Public Module modDSS

    ''' <summary>
    ''' The file name of a path with its extension, for example "Basin.dss" for
    ''' "C:\Data\Basin.dss"; a bare name comes back unchanged.
    ''' </summary>
    Public Function ParseFileName(ByVal sPath As String) As String
        Dim nSep As Integer = sPath.LastIndexOfAny(New Char() {"\"c, "/"c})
        Return sPath.Substring(nSep + 1)
    End Function

    ''' <summary>
    ''' The DSS data type of a time series type's DataType: INST-VAL for instantaneous values,
    ''' INST-CUM for cumulative, PER-CUM for incremental, PER-AVER for averages, PER-MAX and
    ''' PER-MIN for maxima and minima. Unknown types are taken as instantaneous values.
    ''' </summary>
    Public Function DSSDataType(ByVal sDataType As String) As String
        Select Case LCase(Trim(sDataType))
            Case "cumulative", "2"
                Return "INST-CUM"
            Case "incremental", "3"
                Return "PER-CUM"
            Case "average", "4"
                Return "PER-AVER"
            Case "maximum", "5"
                Return "PER-MAX"
            Case "minimum", "6"
                Return "PER-MIN"
            Case Else
                Return "INST-VAL"
        End Select
    End Function

    ''' <summary>
    ''' The DSS E part (time interval) of a time series interval, for example "1HOUR" for
    ''' "1 Hour" and "15MIN" for "15 Minute".
    ''' </summary>
    Public Function DSSInterval(ByVal sInterval As String) As String
        Dim s As String = UCase(Replace(Trim(sInterval), " ", ""))
        If s.EndsWith("MINUTE") Then s = s.Substring(0, s.Length - 3)
        If s.EndsWith("S") Then s = s.Substring(0, s.Length - 1)
        Return s
    End Function

End Module
