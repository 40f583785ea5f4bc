' Builds square initials avatars for users and caches them as PNG files under
' TEMP_LETTER_PROFILE_PATH. A name is reduced to one or two capital letters, and a colour is
' picked from a twelve-entry palette by user ID Mod 12; both go into the file name. The drawing
' functions read letters and colour index back out of that file name, paint white letters on a
' coloured square and save it, so the file name is the only link between naming and drawing.
' GetUserImage and the path functions load or return an existing file and create one only when it
' is missing.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports OM.Common

Public Class LetterImage
  ''' <summary>
  ''' Twelve entries, indexes 0 to 11. Its Length (12) is the Mod divisor, so colour indexes in file
  ''' names stay in that range for non-negative IDs.
  ''' </summary>
  Shared _userLetterColor(11) As String

  ''' <summary>
  ''' Must run before any other member. Until then every palette entry is Nothing and
  ''' GetUserLetterColor returns Nothing.
  ''' </summary>
  Public Shared Sub Init()
    CreateUserColorarray()
  End Sub

  Private Shared Sub CreateUserColorarray()
    _userLetterColor(0) = "#AB47BC"
    _userLetterColor(1) = "#689F38"
    _userLetterColor(2) = "#00897B"
    _userLetterColor(3) = "#5D4037"
    _userLetterColor(4) = "#F4511E"
    _userLetterColor(5) = "#78909C"
    _userLetterColor(6) = "#E91E63"
    _userLetterColor(7) = "#EF6C00"
    _userLetterColor(8) = "#9C27B0"
    _userLetterColor(9) = "#3F51B5"
    _userLetterColor(10) = "#0097A7"
    _userLetterColor(11) = "#039BE5"
  End Sub

  Public Shared Function GetLetterImageName(ByVal userID As Long, ByVal name As String, Optional isBig As Boolean = False) As String
    Try
      Dim nm As String = GetLetterName(name)
      ' Example: user 25 named "Anna Maria" gives "UP25_AM_1.png" (25 Mod 12 = 1), or
      ' "UP25_AM_1_B.png" when isBig. The letters never contain "_" because GetLetterName removes
      ' it, so splitting on "_" later recovers each part.
      Return $"UP{userID}_{nm}_{userID Mod _userLetterColor.Length}{IIf(isBig, "_B", "")}.png"
    Catch ex As Exception
    End Try
  End Function

  Public Shared Function GetLetterName(ByVal name As String) As String
    Try
      ' The first letter comes from the cleaned name, and only the first two words count. "Anna Maria
      ' Lopez" gives "AM", and "mary-jane" gives "MJ".
      name = name.Replace("-", " ").Replace("_", " ").Replace("""", "").Replace("'", "").Trim
      Dim nm As String = Left(name, 1).ToUpper()
      ' Splitting on single spaces means a double space leaves an empty second word, so "Anna
      ' Maria" yields only "A". A blank name yields an empty string.
      Dim sname As String() = name.Split(" ")
      If sname.Length > 1 Then
        Dim sn As String = Left(sname(1).Trim(), 1).ToUpper()
        nm = nm & sn
      End If
      Return nm
    Catch ex As Exception
      ' A null name lands here: the error is logged and the function returns Nothing.
      LogData(ex)
    End Try
  End Function

  Public Shared Function GetUserLetterColor(ByVal userID As Long) As String
    Try
      ' Uses the same index as GetLetterImageName, so the returned colour matches the avatar
      ' background. A negative ID gives a negative Mod result, and the failed lookup is logged and
      ' returns Nothing.
      Return _userLetterColor(userID Mod _userLetterColor.Length)
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Sub DeleteLetterImage(letterKey As String)
    Try
      If String.IsNullOrEmpty(letterKey) Then
        Return
      End If

      ' letterKey is a bare file name as produced by GetLetterImageName. Any exception from the
      ' delete is swallowed.
      DeleteFile(IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterKey))
    Catch ex As Exception

    End Try
  End Sub

  Private Shared Function CreateLetterImage(letterPath As String) As Bitmap
    Try
      ' For "UP25_AM_1.png" this gives arr(1) = "AM" and arr(2) = "1". A "_B" suffix lands in
      ' arr(3) and is not read.
      Dim arr As String() = IO.Path.GetFileName(letterPath).Replace(".jpg", "").Replace(".png", "").Split("_")
      Dim verticalPos As Integer = 3
      Dim name As String = arr(1)
      Dim fntSize As Integer = 20
      Dim stringFormat As New StringFormat
      stringFormat.Alignment = StringAlignment.Center

      ' Two letters get a smaller font and a larger top offset inside the 38-pixel square. One
      ' letter uses size 20 with a 3-pixel offset.
      If name.Length > 1 Then
        fntSize = 12
        verticalPos = 10
      End If

      Const bSize As Integer = 38
      Dim letterImg As New Bitmap(bSize, bSize)
      Dim font As New Font("Arial", fntSize)
      Dim g As Graphics = Graphics.FromImage(letterImg)
      Dim rect As New Rectangle(0, verticalPos, bSize, bSize)

      ' arr(2) is converted implicitly to the palette index. A file name not shaped like
      ' GetLetterImageName output throws here and is logged.
      Dim myBrush As Brush = New SolidBrush(ColorTranslator.FromHtml(_userLetterColor(arr(2))))
      g.FillRectangle(myBrush, 0, 0, bSize, bSize)
      Using whiteBrush As New SolidBrush(Drawing.Color.White)
        g.DrawString(name.ToUpper, font, whiteBrush, rect, stringFormat)
      End Using
      myBrush.Dispose()
      font.Dispose()
      g.Dispose()
      ' The file is written before returning, so later calls load it instead of redrawing. The
      ' caller owns the returned bitmap.
      letterImg.Save(letterPath)
      Return letterImg
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function CreateBigLetterImage(letterPath As String, Optional saveImage As Boolean = False) As Bitmap
    Try
      Dim arr As String() = IO.Path.GetFileName(letterPath).Replace(".jpg", "").Replace(".png", "").Split("_")
      Dim name As String = arr(1)
      Dim fntSize As Integer = 72
      Dim stringFormat As New StringFormat
      stringFormat.Alignment = StringAlignment.Center

      If name.Length > 1 Then
        fntSize = 42
      End If

      Dim letterImg As New Bitmap(PROFILE_SIZE, PROFILE_SIZE)
      Dim font As New Font("Arial", fntSize)
      Dim g As Graphics = Graphics.FromImage(letterImg)
      ' The text rectangle starts half a font height above the middle of the PROFILE_SIZE square,
      ' which centres the letters vertically.
      Dim rect As New Rectangle(0, PROFILE_SIZE / 2 - font.Height / 2, PROFILE_SIZE, PROFILE_SIZE)
      Dim myBrush As Brush = New SolidBrush(ColorTranslator.FromHtml(_userLetterColor(arr(2))))
      g.FillRectangle(myBrush, 0, 0, PROFILE_SIZE, PROFILE_SIZE)
      Using whiteBrush As New SolidBrush(Drawing.Color.White)
        g.DrawString(name.ToUpper, font, whiteBrush, rect, stringFormat)
      End Using
      myBrush.Dispose()
      font.Dispose()
      g.Dispose()
      ' Every caller in this class passes True, so the big file is always written.
      If saveImage Then
        letterImg.Save(letterPath)
      End If

      Return letterImg
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function GetUserImage(userID As Integer, Optional isBig As Boolean = False) As Image
    Try
      Dim user As LUser = OM.User.UserCollection.GetUser(userID)
      If user IsNot Nothing Then
        Dim letterPath As String
        Dim letterImg As Bitmap
        Dim letterKey As String = user.PhotoLetterKey
        ' The small key is derived once, stored on the user and reused on later calls.
        If String.IsNullOrEmpty(letterKey) Then
          letterKey = GetLetterImageName(userID, user.Name)
          user.PhotoLetterKey = letterKey
        End If

        If isBig Then
          ' The big key is rebuilt on each call and never stored, so PhotoLetterKey only ever
          ' holds the small variant.
          letterKey = GetLetterImageName(userID, user.Name, isBig)
        End If

        letterPath = IO.Path.Combine(OM.Common.Modcommon.TEMP_LETTER_PROFILE_PATH, letterKey)
        If IO.File.Exists(letterPath) Then
          letterImg = OM.Common.Modcommon.ImageFromFile(letterPath)
        ElseIf isBig Then
          letterImg = CreateBigLetterImage(letterPath, True)
        Else
          letterImg = CreateLetterImage(letterPath)
        End If

        Return letterImg
      End If

      ' A user ID with no user falls back to the bundled Male_online image.
      Return My.Resources.Male_online
    Catch ex As Exception
      LogData(ex)
    End Try
    Return Nothing
  End Function

  Public Shared Function GetUserImagePath(userID As Integer, Optional isBig As Boolean = False) As String
    Try
      Dim user As LUser = OM.User.UserCollection.GetUser(userID)
      Dim letterPath As String = ""
      If user IsNot Nothing Then
        Dim letterKey As String = user.PhotoLetterKey
        If String.IsNullOrEmpty(letterKey) Then
          letterKey = GetLetterImageName(userID, user.Name, isBig)
          ' Only the small key is cached on the user, matching GetUserImage.
          If Not isBig Then
            user.PhotoLetterKey = letterKey
          End If
        End If

        If isBig Then
          letterKey = GetLetterImageName(userID, user.Name, isBig)
          letterPath = IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterKey)
          If Not IO.File.Exists(letterPath) Then
            ' The bitmap is needed only for writing the file, so it is disposed at once.
            Using createdImg As Bitmap = CreateBigLetterImage(letterPath, True)
            End Using
          End If
        Else
          letterPath = IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterKey)
          If Not IO.File.Exists(letterPath) Then
            Using createdImg As Bitmap = CreateLetterImage(letterPath)
            End Using
          End If
        End If


      End If
      ' Returns an empty string when the user is not found.
      Return letterPath
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function

  Public Shared Function GetUserImagePathByName(displayName As String, Optional isBig As Boolean = False) As String
    Try
      ' User ID 0 fixes the prefix at UP0 and the colour index at 0, so every name with the same
      ' initials shares one file. Example: "Mary Jane" gives "UP0_MJ_0.png".
      Dim letterKey As String = GetLetterImageName(0, displayName, isBig)
      Dim letterPath As String = IO.Path.Combine(TEMP_LETTER_PROFILE_PATH, letterKey)
      If (Not IO.File.Exists(letterPath)) Then
        If (isBig) Then
          Using createdImg As Bitmap = CreateBigLetterImage(letterPath, True)
          End Using
        Else
          Using createdImg As Bitmap = CreateLetterImage(letterPath)
          End Using
        End If
      End If
      Return letterPath
    Catch ex As Exception
      LogData(ex)
    End Try
  End Function


End Class
