''' <summary>
''' Resolves the current UTC offset, the current time in an event's zone, and time zones from either
''' a system id string or a numeric index. Both lookups go through
''' TimeZoneInfo.FindSystemTimeZoneById. They fall back to TimeZoneInfo.Local when the input is
''' empty, unmapped or names a zone this machine lacks, so callers always receive a zone and no
''' lookup exception escapes. The offset and event-time helpers read the clock at the moment of each
''' call, so two calls can fall on either side of a daylight-saving change. The class keeps no
''' state.
''' </summary>
Public Class PlatformDependentUtil

    ''' <summary>
    ''' The offset is taken at the current UTC instant, so it includes any daylight-saving shift in
    ''' effect now. For example, a zone at +1:00 in standard time returns +2:00 while its summer
    ''' rule applies.
    ''' </summary>
    Public Shared Function GetLocalUTCOffset() As TimeSpan
        Return TimeZoneInfo.Local.GetUtcOffset(DateTime.UtcNow)
    End Function

    ''' <summary>
    ''' Converts the current UTC instant into the event's own zone rather than the machine's, so an
    ''' event three hours behind the machine sees a wall-clock time three hours earlier. The
    ''' result's Kind is Unspecified unless that zone is the local or UTC zone, so treat it as a
    ''' wall-clock value.
    ''' </summary>
    Public Shared Function GetNowInEventTZ(ei As EventItem) As Date
        Return TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, ei.TimeZone)
    End Function

    ''' <summary>
    ''' Looks up a zone by its system identifier, such as "Tokyo Standard Time". A null or empty id
    ''' and any lookup failure both yield the local zone, so the result cannot tell a bad id from a
    ''' request for local time.
    ''' </summary>
    Public Shared Function GetTimeZoneByID(ByVal id As String) As TimeZoneInfo
        Dim ret As TimeZoneInfo
        Try
            ' Tested first because FindSystemTimeZoneById throws on a null argument; empty input
            ' is sent to the local zone by the same branch.
            If String.IsNullOrEmpty(id) Then
                ret = TimeZoneInfo.Local
            Else
                ret = TimeZoneInfo.FindSystemTimeZoneById(id)
            End If
        Catch ex As Exception
            ' Reached when the id is not known on this machine or its definition cannot be read;
            ' the error is discarded and the local zone is returned.
            ret = TimeZoneInfo.Local
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Maps a numeric index onto a system zone id. The index set is sparse: 0, -1 and every
    ''' unlisted value give the local zone. For example, 235 resolves to "Tokyo Standard Time",
    ''' while 236 falls to Case Else and resolves to the local zone.
    ''' </summary>
    Public Shared Function GetTimeZoneByIndex(ByVal tzIndex As Int32) As TimeZoneInfo
        Dim ret As TimeZoneInfo
        Try
            ' VB tests the Case expressions top to bottom and takes the first match. All values
            ' here are distinct, though two of them name the same zone.
            Select Case tzIndex
                ' Both values return the local zone directly, without a lookup that could fail.
                Case 0, -1
                    ret = TimeZoneInfo.Local
                Case 1
                    ' Each branch passes a fixed id. An id absent from the machine's zone list
                    ' raises TimeZoneNotFoundException, which the catch turns into the local zone,
                    ' so one index can resolve differently on machines with different zone lists.
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Samoa Standard Time")
                Case 2
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Hawaiian Standard Time")
                Case 3
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Alaskan Standard Time")
                Case 4
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Pacific Standard Time")
                Case 10
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Mountain Standard Time")
                Case 13
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Mexico Standard Time 2")
                Case 15
                    ret = TimeZoneInfo.FindSystemTimeZoneById("US Mountain Standard Time")
                Case 20
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time")
                Case 25
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Canada Central Standard Time")
                Case 30
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Mexico Standard Time")
                Case 33
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Central America Standard Time")
                Case 35
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Eastern Standard Time")
                Case 40
                    ret = TimeZoneInfo.FindSystemTimeZoneById("US Eastern Standard Time")
                Case 45
                    ret = TimeZoneInfo.FindSystemTimeZoneById("SA Pacific Standard Time")
                Case 50
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Atlantic Standard Time")
                Case 55
                    ret = TimeZoneInfo.FindSystemTimeZoneById("SA Western Standard Time")
                Case 56
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Pacific SA Standard Time")
                Case 60
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Newfoundland Standard Time")
                Case 65
                    ret = TimeZoneInfo.FindSystemTimeZoneById("E. South America Standard Time")
                Case 70
                    ret = TimeZoneInfo.FindSystemTimeZoneById("SA Eastern Standard Time")
                Case 73
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Greenland Standard Time")
                Case 75
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Mid-Atlantic Standard Time")
                Case 80
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Azores Standard Time")
                Case 83
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Cape Verde Standard Time")
                Case 85
                    ret = TimeZoneInfo.FindSystemTimeZoneById("GMT Standard Time")
                Case 90
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Greenwich Standard Time")
                Case 95
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Central Europe Standard Time")
                Case 100
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Central European Standard Time")
                Case 105
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Romance Standard Time")
                Case 110
                    ret = TimeZoneInfo.FindSystemTimeZoneById("W. Europe Standard Time")
                Case 113
                    ret = TimeZoneInfo.FindSystemTimeZoneById("W. Central Africa Standard Time")
                Case 115
                    ret = TimeZoneInfo.FindSystemTimeZoneById("E. Europe Standard Time")
                Case 120
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Egypt Standard Time")
                Case 125
                    ret = TimeZoneInfo.FindSystemTimeZoneById("FLE Standard Time")
                Case 130
                    ret = TimeZoneInfo.FindSystemTimeZoneById("GTB Standard Time")
                Case 135
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Israel Standard Time")
                Case 140
                    ret = TimeZoneInfo.FindSystemTimeZoneById("South Africa Standard Time")
                Case 145
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Russian Standard Time")
                Case 150
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Arab Standard Time")
                Case 155
                    ret = TimeZoneInfo.FindSystemTimeZoneById("E. Africa Standard Time")
                Case 158
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Arabic Standard Time")
                Case 160
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Iran Standard Time")
                Case 165
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Arabian Standard Time")
                Case 170
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Caucasus Standard Time")
                Case 175
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Afghanistan Standard Time")
                Case 180
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Ekaterinburg Standard Time")
                Case 185
                    ret = TimeZoneInfo.FindSystemTimeZoneById("West Asia Standard Time")
                Case 190
                    ret = TimeZoneInfo.FindSystemTimeZoneById("India Standard Time")
                Case 193
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Nepal Standard Time")
                Case 195
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Central Asia Standard Time")
                Case 200
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Sri Lanka Standard Time")
                Case 201
                    ret = TimeZoneInfo.FindSystemTimeZoneById("N. Central Asia Standard Time")
                Case 203
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Myanmar Standard Time")
                Case 205
                    ret = TimeZoneInfo.FindSystemTimeZoneById("SE Asia Standard Time")
                Case 207
                    ret = TimeZoneInfo.FindSystemTimeZoneById("North Asia Standard Time")
                Case 210
                    ret = TimeZoneInfo.FindSystemTimeZoneById("China Standard Time")
                Case 215
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Singapore Standard Time")
                Case 220
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Taipei Standard Time")
                Case 225
                    ret = TimeZoneInfo.FindSystemTimeZoneById("W. Australia Standard Time")
                Case 227
                    ret = TimeZoneInfo.FindSystemTimeZoneById("North Asia East Standard Time")
                Case 230
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Korea Standard Time")
                Case 235
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Tokyo Standard Time")
                Case 240
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Yakutsk Standard Time")
                Case 245
                    ret = TimeZoneInfo.FindSystemTimeZoneById("AUS Central Standard Time")
                Case 250
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Cen. Australia Standard Time")
                Case 255
                    ret = TimeZoneInfo.FindSystemTimeZoneById("AUS Eastern Standard Time")
                Case 260
                    ret = TimeZoneInfo.FindSystemTimeZoneById("E. Australia Standard Time")
                Case 265
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Tasmania Standard Time")
                Case 270
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Vladivostok Standard Time")
                Case 275
                    ret = TimeZoneInfo.FindSystemTimeZoneById("West Pacific Standard Time")
                Case 280
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Central Pacific Standard Time")
                Case 285
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Fiji Standard Time")
                Case 290
                    ret = TimeZoneInfo.FindSystemTimeZoneById("New Zealand Standard Time")
                Case 300
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Tonga Standard Time")
                ' This index and 65 pass the same id, so both return equal zones.
                Case 268435486
                    ret = TimeZoneInfo.FindSystemTimeZoneById("E. South America Standard Time")
                ' Evaluated at run time, on each call that gets this far. The UInt32 2147483712 is
                ' split into bytes and read back as an Int32, which reinterprets its bits:
                ' 2147483712 − 4294967296 = −2147483584, one below the next case. A plain literal
                ' 2147483712 would be a Long and could never equal an Int32 index.
                Case BitConverter.ToInt32(BitConverter.GetBytes(UInt32.Parse("2147483712")), 0)
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Azerbaijan Standard Time")
                ' From here the indices run one apart from −2147483583 to −2147483565. They then
                ' skip −2147483564, which falls to Case Else, and resume at −2147483563.
                Case -2147483583
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Middle East Standard Time")
                Case -2147483582
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Jordan Standard Time")
                Case -2147483581
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time (Mexico)")
                Case -2147483580
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Mountain Standard Time (Mexico)")
                Case -2147483579
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Pacific Standard Time (Mexico)")
                Case -2147483578
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Namibia Standard Time")
                Case -2147483577
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Georgian Standard Time")
                Case -2147483576
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Central Brazilian Standard Time")
                Case -2147483575
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Montevideo Standard Time")
                Case -2147483574
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Armenian Standard Time")
                Case -2147483573
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Venezuela Standard Time")
                Case -2147483572
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Argentina Standard Time")
                Case -2147483571
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Morocco Standard Time")
                Case -2147483570
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Pakistan Standard Time")
                Case -2147483569
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Mauritius Standard Time")
                Case -2147483568
                    ' This id names a zero-offset zone without daylight saving, so conversions
                    ' through it never shift seasonally.
                    ret = TimeZoneInfo.FindSystemTimeZoneById("UTC")
                Case -2147483567
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Paraguay Standard Time")
                Case -2147483566
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Kamchatka Standard Time")
                Case -2147483565
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Bangladesh Standard Time")
                Case -2147483563
                    ret = TimeZoneInfo.FindSystemTimeZoneById("Ulaanbaatar Standard Time")
                ' The last three indices stand apart from the run above and from each other, with
                ' gaps of 9 and 13; values between them fall to Case Else.
                Case -2147479550
                    ret = TimeZoneInfo.FindSystemTimeZoneById("UTC-02")
                Case -2147479541
                    ret = TimeZoneInfo.FindSystemTimeZoneById("UTC-11")
                Case -2147479528
                    ret = TimeZoneInfo.FindSystemTimeZoneById("UTC+12")
                ' Any unlisted index, including every positive value above 300 except 268435486,
                ' returns the local zone without a lookup.
                Case Else
                    ret = TimeZoneInfo.Local
            End Select
        Catch ex As Exception
            ' Catches a missing zone id and any other lookup error, returning the local zone just
            ' as GetTimeZoneByID does.
            ret = TimeZoneInfo.Local
        End Try
        ' ret is always assigned by this point, because every Case branch, Case Else and the catch
        ' set it.
        Return ret
    End Function

End Class
