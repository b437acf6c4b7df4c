''' <summary>
''' Reads a media file's metadata through a MediaInfo instance and returns a cVideo_Mediainfo
''' holding runtime, exact duration, bitrates, audio languages and any 3D layout. Defaults are set
''' before the file is opened, so fields keep them when metadata is absent. Open sits in a Try whose
''' exception is discarded, and all reading happens in Finally, so the queries run and an object is
''' returned even when Open throws.
''' </summary>
Module MMediaInfo
    Public Function GetMediaInfo(ByVal strFile As String) As cVideo_Mediainfo

        Status("Collect infos from file '" & System.IO.Path.GetFileName(strFile) & "'", True)

        Dim mVideo As New cVideo_Mediainfo
        With mVideo
            .Runtime = 0
            .Duration_MS = 0
            .Duration_Accurate = ""
            .Language = ""

        End With

        Dim MI As New MediaInfo

        Try
            MI.Open(strFile)

        Catch ex As Exception
        Finally
            ' This runs whether or not Open succeeded, so a failed Open still returns the defaults
            ' unless the queries yield values.
            MI.Inform()
            If IsNumeric(MI.Get_(MediaInfo.StreamKind.General, 0, "Duration", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name)) Then

                mVideo.Duration_MS = MI.Get_(MediaInfo.StreamKind.General, 0, "Duration", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name)
                ' Duration comes in milliseconds, e.g. 5400000 gives 5400 seconds and then 90
                ' minutes.
                mVideo.Runtime = Val((mVideo.Duration_MS / 1000) / 60)  ' Wert in Minuten
                ' For 5400000 ms this gives "01:30:00".
                mVideo.Duration_Accurate = TimeSpan.FromMilliseconds(mVideo.Duration_MS).ToString
            End If

            ' Bits per second are divided by 1000 and shown without decimals, e.g. 8500000 gives
            ' "8500"; a missing value gives "0".
            mVideo.Bitrate_All = (Val(MI.Get_(MediaInfo.StreamKind.General, 0, "BitRate", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name)) / 1000).ToString("0")

            Dim list_Audio_Lang As New List(Of String)

            ' With no audio streams the loop is skipped and Language ends up empty.
            For AudioStream As Integer = 0 To MI.Count_Get(MediaInfo.StreamKind.Audio) - 1
                list_Audio_Lang.Add(MI.Get_(MediaInfo.StreamKind.Audio, AudioStream, "Language", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name))
            Next

            ' Bitrate_Video and the 3D fields are set only when there is exactly one video stream.
            If MI.Count_Get(MediaInfo.StreamKind.Video) = 1 Then

                Dim V_MultiView_Layout As String = MI.Get_(MediaInfo.StreamKind.Video, 0, "MultiView_Layout", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name)

                Dim V_MultiView_Count As Integer = Val(MI.Get_(MediaInfo.StreamKind.Video, 0, "MultiView_Count", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name))
                Dim Vi_Width As Integer = Val(MI.Get_(MediaInfo.StreamKind.Video, 0, "Width", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name))
                Dim Vi_Height As Integer = Val(MI.Get_(MediaInfo.StreamKind.Video, 0, "Height", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name))

                mVideo.Bitrate_Video = (Val(MI.Get_(MediaInfo.StreamKind.Video, 0, "BitRate", MediaInfo.InfoKind.Text, MediaInfo.InfoKind.Name)) / 1000).ToString("0")


                If V_MultiView_Count >= 2 Then

                    mVideo.mv3D = True

                    ' Top-bottom is checked before side, and any other layout leaves mvLayout
                    ' unset.
                    If V_MultiView_Layout.ToLower.StartsWith("top-bottom") Then
                        ' A top-bottom frame at most 1080 high counts as half, e.g. 1920x1080 is
                        ' half and 1920x2160 is full.
                        If Vi_Height <= 1080 Then
                            mVideo.mvLayout = eVideo_Mediainfo_Layout.Half_Top_and_Bottom
                        Else
                            mVideo.mvLayout = eVideo_Mediainfo_Layout.Top_and_Bottom
                        End If

                    ElseIf V_MultiView_Layout.ToLower.StartsWith("side") Then
                        If Vi_Width <= 1920 Then
                            mVideo.mvLayout = eVideo_Mediainfo_Layout.Half_Side_by_Side
                        Else
                            mVideo.mvLayout = eVideo_Mediainfo_Layout.Side_by_Side
                        End If

                    End If

                End If

            End If
            ' Languages are joined in stream order, e.g. "English|German".
            mVideo.Language = String.Join("|", list_Audio_Lang.ToArray)
        End Try

        Return mVideo
    End Function
End Module
