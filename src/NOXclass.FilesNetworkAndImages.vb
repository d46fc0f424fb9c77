Option Strict Off
Option Explicit On

Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Imports System.Drawing.Imaging
Imports System.IO
Imports System.Net
Imports Net = System.Net

Partial Public Class NOXclass


   Public Function Combine2TextArraysInto1(ByVal t1 As String, ByVal t2 As String) As String
      Dim tempArray() As String
      Dim i As Integer
      Dim workString As String

      Dim sb As New StringBuilder
      ' Carriage returns are removed so CRLF and LF input both split cleanly on LF alone.
      t1 = Replace(t1, lorvitorChr(13), "")
      t2 = Replace(t2, lorvitorChr(13), "")
      ' t1 should end with a line break, otherwise its last line and t2's first line merge into
      ' one.
      tempArray = (t1 + t2).Split(Microsoft.VisualBasic.ChrW(10))

      ' Sorting puts duplicates next to each other, so the loop below only compares neighbours.
      System.Array.Sort(tempArray)


      workString = tempArray(0)
      For i = 1 To UBound(tempArray)
         If tempArray(i) = workString Then
            tempArray(i) = ""
         Else
            workString = tempArray(i)
         End If
      Next

      ' Blanked duplicates and empty lines are skipped, and every kept line ends in CRLF.
      For i = 0 To UBound(tempArray)
         If Not tempArray(i) = "" Then
            sb.Append(tempArray(i) + vbCrLf)
         End If
      Next

      Return sb.ToString()
   End Function


	Public Function THSgetRealTemp(ByVal wert As Integer) As String
		Dim sTemp As Single
		sTemp = wert / 100.0
		' Readings above 100 degrees encode negative temperatures, e.g. 10250 gives 102.5 and then
		' -2.5, while 2350 gives 23.5.
		If (sTemp > 100) Then sTemp = -(sTemp - 100)
		
		' The decimal separator follows the current culture.
		THSgetRealTemp = Format(sTemp, "0.0")
		
	End Function

   Public Function GetHowManyScreenOnPC() As Integer
      ' UBound plus one is the number of connected screens.
      Return UBound(Screen.AllScreens) + 1
   End Function


   ''' <summary>
   ''' Deletes a folder and all its sbfolders and all the files within.
   ''' </summary>
   ''' <param name="folderName">The name of the folder to delete, with complete path.</param>
   Public Sub DeleteFolder(ByVal folderName As String)
      Try
         System.IO.Directory.Delete(folderName, True)
      Catch e As Exception
         ' Failures are shown in a message box instead of being thrown, so the caller cannot tell
         ' the delete failed.
         MsgBox("Error deleting folder:" + folderName + vbCrLf + e.ToString)
      End Try
   End Sub

   Public Sub CopyFolder(ByVal sourceFolder As String, ByVal destinationFolder As String)
      If Not System.IO.Directory.Exists(destinationFolder) Then
         System.IO.Directory.CreateDirectory(destinationFolder)
      End If
      Dim file As String
      For Each file In System.IO.Directory.GetFiles(sourceFolder)
         ' Files already in the destination are overwritten.
         System.IO.File.Copy(file, System.IO.Path.Combine(destinationFolder, System.IO.Path.GetFileName(file)), True)
      Next
      Dim folder As String

      For Each folder In System.IO.Directory.GetDirectories(sourceFolder)
         ' Folders named .svn are skipped at every level, in any letter case.
         If Not UCase(System.IO.Path.GetFileName(folder)) = ".SVN" Then CopyFolder(folder, System.IO.Path.Combine(destinationFolder, System.IO.Path.GetFileName(folder)))
      Next
   End Sub

   Public Function GetExeVersion(ByVal fileName As String) As String
      Dim myVersionInfo As System.Diagnostics.FileVersionInfo = System.Diagnostics.FileVersionInfo.GetVersionInfo(fileName)
      
      GetExeVersion = myVersionInfo.FileVersion
      
   End Function

   Public Sub ConvertBmp2Png(ByVal inputFilename As String, ByVal outputFilename As String)
      Dim myImage As New Bitmap(inputFilename)
      Try
         myImage.Save(outputFilename, Imaging.ImageFormat.Png)
      Finally
         myImage.Dispose()
      End Try
   End Sub

   Public Sub ConvertPNG2BMP(ByVal inputFilename As String, ByVal outputFilename As String)
      Dim myImage As New Bitmap(inputFilename)
      Try
         myImage.Save(outputFilename, ImageFormat.Bmp)
      Finally
         myImage.Dispose()
      End Try
   End Sub


   Public Sub ConvertPNG2BMP8Pp(ByVal inputFilename As String, ByVal outputFilename As String)
      Dim tempFilename As String
      ' The temporary name swaps the last three characters of the output name for "gif", so
      ' "a.bmp" becomes "a.gif"; this assumes a three-letter extension.
      tempFilename = Left$(outputFilename, Len(outputFilename) - 3) + "gif"
      Dim myImage As New Bitmap(inputFilename)
      Dim myGifImage As Bitmap = Nothing
      Try
         ' The round trip through GIF reduces the image to a 256-colour palette, so the bitmap saved
         ' below comes out 8 bits per pixel.
         myImage.Save(tempFilename, Imaging.ImageFormat.Gif)
         myGifImage = New Bitmap(tempFilename)
         myGifImage.Save(outputFilename, ImageFormat.Bmp)
      Finally
         myImage.Dispose()
         If myGifImage IsNot Nothing Then myGifImage.Dispose()
      End Try

      ' Deleted only after both bitmaps are disposed, because a Bitmap loaded from a file keeps
      ' that file locked until disposal.
      File.Delete(tempFilename)

   End Sub

   Public Function IsIPaddress(ByVal whichString As String) As Boolean
      If Len(whichString) > 0 Then
         ' 48 to 57 are the character codes of "0" to "9"; nothing after the first character is
         ' checked.
         If Asc(Left(whichString, 1)) >= 48 And Asc(Left(whichString, 1)) <= 57 Then
            IsIPaddress = True
         Else
            IsIPaddress = False
         End If
      Else
         Return False
      End If

   End Function

   Public Function IsNumeric(ByVal value As String) As Boolean
      ' Thousands separators are accepted, e.g. "1,000.5", and this member hides the Visual Basic
      ' IsNumeric inside this class.
      Dim strRegex As String = "(^[-+]?\d+(,?\d*)*\.?\d*([Ee][-+]\d*)?$)|" & "(^[-+]?\d?(,?\d*)*\.\d+([Ee][-+]\d*)?$)"
      Dim re As New Regex(strRegex, RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.IgnorePatternWhitespace)
      'Create the regular expression object and match with our
      'regular expression and the value passed to the function
      Return (re.Match(value)).Success
   End Function

   Public Function IsIpv4Address(ByVal whichString As String) As Boolean
      Try
         'First split the string into 4 substrings using the given 
         'separator. Use the String.Split() method
         Dim res() As String = whichString.Split(CChar("."))
         Dim isValid As Boolean = False
         'If there are less than 4 items in the array after splitting, 
         'the string is not an IP address, so return false
         If res.Length < 4 Then Return False
         Dim cnt As Integer
         ' Only the first four parts are checked, so extra parts after a fourth dot are ignored.
         For cnt = 0 To 3
            'Check if the each part is numeric
            'and has a value between 0 to 255.
            'If not return false
            If IsNumeric(res(cnt)) Then
               If CInt(res(cnt)) > 255 Or CInt(res(cnt)) < 0 Then
                  Return False
               Else
                  If CInt(res(cnt)) > 0 And CInt(res(cnt)) < 256 Then
                     isValid = True
                  End If
               End If
            Else
               Return False
            End If
         Next cnt
         'If we come here, then the given string represents 
         'a valid IP address. Hence return true
         Return isValid
      Catch ex As Exception
         Return False
      End Try
   End Function

   Public Function IsIpv4AddressEqual(ByVal address1 As String, ByVal address2 As String) As Boolean
      Try
         Dim res1() As String = address1.Split(CChar("."))
         Dim res2() As String = address2.Split(CChar("."))
         If res1.Length < 4 Or res2.Length < 4 Then Return False
         Dim cnt As Integer
         For cnt = 0 To 3
            If CInt(res1(cnt)) <> CInt(res2(cnt)) Then
               Return False
            End If
         Next cnt
         Return True
      Catch ex As Exception
         Return False
      End Try

   End Function

   ''' <summary>
   ''' this function will delete all leading 0 in a string, especially important for Display IP and Real Ip
   ''' </summary>
   ''' <param name="pnulls">ip input string</param>
   ''' <returns>return a string representation of Ip without leading 0</returns>
   Public Function GetRealIP(ByVal pnulls As String) As String
      ' IsIPaddress only checks that the first character is a digit, so host names are returned
      ' unchanged.
      If IsIPaddress(pnulls) Then
         Dim regex As New Regex("0*([0-9]+)")
         Return regex.Replace(pnulls, "${1}")
      Else
         Return pnulls
      End If
   End Function
   ''' <summary>
   ''' Outputs the IP addresses from a DNS look up
   ''' </summary>
   ''' <param name="hostEntry">DNS host name</param>
   ''' <returns>A string array of all the IP addresses returned for the requested host name or one IP address</returns>
   Public Function GetIpFromDns(ByVal hostEntry As String) As String()
      Dim ip As IPAddress() = Nothing
      Dim ips As String() = Nothing
      Try
         'Get the IP Address of the passed Host Server
         If Not String.IsNullOrEmpty(hostEntry) Then ip = Dns.GetHostAddresses(hostEntry)

         ReDim ips(ip.Length - 1)
         For i As Integer = 0 To ip.Length - 1
            ips(i) = ip(i).ToString()
         Next
      Catch ex As Exception
      End Try
      Return ips
   End Function

   Public Function GetIPv4Address(ByVal hostEntry As String) As String()
      Dim myIPs As New List(Of String)
      Dim ip As IPAddress() = Nothing
      'Get the IP Address of the passed Host Server
      ip = Dns.GetHostAddresses(hostEntry)
      For Each i As IPAddress In ip
         ' Only IPv4 addresses are kept; IPv6 results are dropped.
         If i.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
            myIPs.Add(i.ToString())
         End If
      Next
      Return myIPs.ToArray()
   End Function

   Public Function GetLocalIPv4Address() As String()
      Dim hostName As String = Dns.GetHostName()
      Return GetIPv4Address(hostName)
   End Function


   ''' <summary>
   '''    Creates the MD5 checksum of the given string.
   ''' </summary>
   Public Function GetMD5(ByVal inputString As String) As String
      Dim md5Hasher As New MD5CryptoServiceProvider
      ' This is one implementation of the abstract class MD5. 
      Dim dataMd5 As Byte() = md5Hasher.ComputeHash(StringToBytes(inputString))
      ' md5 is called to compute the checksum of the byte[]
      Return FAFLStatic.EvreFenEncryption.BuildHashString(dataMd5)
   End Function

   Public Function GetMD5FromBytes(ByRef inputString() As Byte) As String
      Dim md5Hasher As New MD5CryptoServiceProvider
      ' This is one implementation of the abstract class MD5. 
      Dim dataMd5 As Byte() = md5Hasher.ComputeHash(inputString)
      ' md5 is called to compute the checksum of the byte[]
      Return FAFLStatic.EvreFenEncryption.BuildHashString(dataMd5)
   End Function

   ''' <summary>
   ''' check if string having 10 chars and has 2 . then it must be a date, format is dd.mm.yyyy
   ''' </summary>
   Public Function IsDate(ByVal whichDate As String) As Boolean
      If Len(whichDate) <> 10 Then
         Return False
      End If
      If Mid$(whichDate, 3, 1) <> "." Then Return False
      If Mid$(whichDate, 6, 1) <> "." Then Return False
      If Not (IsNumeric(Left$(whichDate, 2)) And IsNumeric(Mid$(whichDate, 4, 2)) And IsNumeric(Right$(whichDate, 4))) Then Return False
      Dim d As Short = CShort(Left$(whichDate, 2))
      Dim m As Short = CShort(Mid$(whichDate, 4, 2))
      Dim y As Short = CShort(Right$(whichDate, 4))
      If d = 0 Then Return False
      If m = 0 Then Return False
      If y = 0 Then Return False
      If m > 12 Then Return False
      ' Years outside 2003 to 2100 are rejected even when the date exists.
      If y < 2003 Or y > 2100 Then Return False
      ' DaysInMonth covers leap years, so 29.02 passes only in leap years.
      If d > DateTime.DaysInMonth(y, m) Then Return False
      Return True
   End Function

   Public Function MakeDuressCode(ByVal normalerCode As Integer) As Integer
      Try
         ' Keeps the leading digits and rolls the last digit up by one, e.g. 1234 gives 1235 and
         ' 1239 gives 1230.
         Return Int(normalerCode \ 10) * 10 + ((normalerCode + 1) Mod 10)
      Catch ex As Exception
      End Try
      Return 0
   End Function
   ''' <summary>
   ''' will zip a list of files into a zipfile.
   ''' </summary>
   ''' <param name="zipFilename">File name of zip file</param>
   ''' <param name="fileListDelimitedByTab">List of file names with full path names delimited by tab</param>
   Public Function ZIPaddToNewFile(ByVal zipFilename As String, ByVal fileListDelimitedByTab As String) As Boolean
      Try
         Dim zipObj As New EACompression.ZipArchive("EACOMPRESSION-LICENSE-KEY")
         Dim s As String() = Split(fileListDelimitedByTab, vbTab)
         Dim i As Integer
         zipObj.Create(zipFilename, True)
         For i = 0 To UBound(s)
            ' Empty entries, e.g. from doubled tabs, are skipped.
            If s(i) <> "" Then zipObj.AddFile(s(i))
         Next i
         ' Any failure while creating or adding gives False instead of an exception.
         Return True
      Catch ex As Exception
         Return False
      End Try
   End Function
   ''' <summary>
   ''' Zips a folder and all its subfolders into one zip file.
   ''' </summary>
   ''' <param name="zipFilename">Name of zip file, with complete path.</param>
   ''' <param name="folderName">Folder to be zipped, with complete path.</param>
   Public Function ZIPfolder(ByVal zipFilename As String, ByVal folderName As String) As Boolean
      Try
         Dim zipObj As New EACompression.ZipArchive("EACOMPRESSION-LICENSE-KEY")
         zipObj.Create(zipFilename, True)
         zipObj.AddDirectory(folderName)
         Return True
      Catch ex As Exception
         Return False
      End Try
   End Function

   Public Function UnZIPfolder(ByVal zipFilename As String, ByVal toFolderName As String) As Boolean
      Try
         Dim zipObj As New EACompression.ZipArchive("EACOMPRESSION-LICENSE-KEY")
         zipObj.Load(zipFilename)
         zipObj.ExtractAll(toFolderName)
         Return True
      Catch ex As Exception
         Return False
      End Try
   End Function


   ''' <summary>
   '''   Given an byte Array this function flattens them, where the Ascii Codes are converted into the Ascii Char with lorvitorChr  
   ''' </summary>
   Public Function MakeStringFromArrayChr(ByRef array() As Byte, ByVal fromPos As Integer, ByVal toPos As Integer, ByRef endflag As Boolean) As String
      Dim outString As New StringBuilder
      Dim i As Integer

      ' Positions are 1-based: position p reads array(p - 1).
      For i = fromPos To toPos
         If i > UBound(array) + 1 Then
            ' endflag is only ever set to True here, never reset, so the caller must start it as
            ' False.
            endflag = True
            Return outString.ToString
         End If
         outString.Append(lorvitorChr(array(i - 1)))
      Next i

      Return outString.ToString
   End Function

   Public Function IsProcessRunning(ByVal processName As String) As Boolean
      Return System.Diagnostics.Process.GetProcessesByName(processName).Length > 0
   End Function

   Public Function myClng(ByVal stringValue As String) As Long
      Dim counter As Integer

      For counter = 0 To 9
         ' Control characters 0 to 9, tab included, are stripped before conversion so padded
         ' values still parse.
         If InStr(stringValue, Chr(counter)) > 0 Then
            stringValue = Replace(stringValue, Chr(counter), "")
         End If
      Next

      ' A blank string gives 0 instead of a conversion error.
      If Len(Trim(stringValue)) = 0 Then
         myClng = 0
      Else
         myClng = CLng(stringValue)
      End If
   End Function
   ' Siblings of myClng: blank gives 0, control characters 0 to 9 are stripped.
   Public Function myCInt(ByVal stringValue As String) As Integer
      Return CInt(myClng(stringValue))
   End Function
   Public Function myCShort(ByVal stringValue As String) As Short
      Return CShort(myClng(stringValue))
   End Function
   Public Function myCByte(ByVal stringValue As String) As Byte
      Return CByte(myClng(stringValue))
   End Function
   Public Function GetAn1VoltFromValue(ByVal an1Value As Byte) As Single
      ' Maps the raw byte linearly onto volts: 0 gives 0.1 V and 241 gives 10.0 V.
      GetAn1VoltFromValue = an1Value / 241 * 9.9 + 0.1
   End Function

   ''' <summary>
   ''' decodes strings when they start with "-ENC:" which stands for encoded String
   ''' </summary>
   Public Function DoENCdecode(ByVal stringToDecode As String) As String
      If stringToDecode.StartsWith("-ENC:") Then
         ' Drops the five-character "-ENC:" prefix before decoding the rest.
         Return FAFLStatic.EvreFenEncoding.DecodeFromBase64(Right(stringToDecode, Len(stringToDecode) - 5))
      Else
         Return stringToDecode
      End If
   End Function
End Class
