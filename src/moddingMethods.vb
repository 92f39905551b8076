' Decides whether a mod is activated by matching a machine-derived hash against text files on
' disk, and records the outcome in bloaded. The constructor runs Hole_V2 first and only falls back
' to Hole when that fails and bV2 is False. Both checks read the processor ID asynchronously
' through WMI, using two event handlers that share globalCPUId and the static1 flag. They then
' build hex hash strings and look for a matching segment inside .txt files. message shows an
' in-game notice whenever bloaded is still False.
Imports System.Management
Imports System.Text
Imports GTA

Public Class moddingMethods
    ''' <summary>
    ''' Completion flag for the WMI query. It is reset to False before each query and set to True by
    ''' ManagementObjectReady, and Hole and Hole_V2 poll it.
    ''' </summary>
    Private static1 As Boolean = False
    Private globalMObjekt As ManagementObject
    ''' <summary>
    ''' Last processor ID delivered by the WMI observer. With several Win32_Processor rows, each
    ''' ObjectReady overwrites it, so the last row wins.
    ''' </summary>
    Private globalCPUId As String = ""
    ''' <summary>
    ''' True only after Hole or Hole_V2 finds a matching file. Both methods set it to False on every
    ''' other path.
    ''' </summary>
    Public bloaded As Boolean = False

    ''' <summary>
    ''' Hashes the ASCII bytes of strInput with MD5 and returns 32 lowercase hex characters.
    ''' Characters outside ASCII are encoded as '?', so "José" and "Jos?" produce the same digest.
    ''' </summary>
    Private Function returnMD5(ByRef strInput As String) As String
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
        Dim bytes As Byte()

        bytes = md5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(strInput))

        Dim sToRet As String = Nothing
        For Each b As Byte In bytes
            sToRet += b.ToString("x2")
        Next

        Return sToRet
    End Function

    ''' <summary>
    ''' Same scheme as returnMD5 but with SHA-256, so the result is always 64 lowercase hex
    ''' characters.
    ''' </summary>
    Private Function returnSHA(strInput As String) As String
        Dim SHA As New System.Security.Cryptography.SHA256CryptoServiceProvider()
        Dim bytes As Byte()

        bytes = System.Text.Encoding.ASCII.GetBytes(strInput)
        bytes = SHA.ComputeHash(bytes)

        Dim sToRet As String = Nothing
        For Each b As Byte In bytes
            sToRet += b.ToString("x2")
        Next

        Return sToRet
    End Function

    ''' <summary>
    ''' Replaces each accented letter with the plain letter at the same index of the second table.
    ''' For example, 'é' sits at index 5 in both tables and maps to 'e', so "José" becomes "Jose".
    ''' Characters not in the table are copied unchanged.
    ''' </summary>
    Private Function convertSpecial(ByVal s As String) As String
        Dim sWithAccents As String = "áàãâäéèêëíìîïóòõôöúùûüçÁÀÃÂÄÉÈÊËÍÌÎÏÓÒÕÖÔÚÙÛÜÇ"
        Dim sWithOutAccents As String = "aaaaaeeeeiiiiooooouuuucAAAAAEEEEIIIIOOOOOUUUUC"

        Dim sNew As String = ""
        For i As Integer = 0 To s.Length - 1
            Dim x As Integer = sWithAccents.IndexOf(s(i))
            If x > -1 Then
                sNew &= sWithOutAccents(x)
            Else
                sNew &= s(i)
            End If
        Next
        Return sNew
    End Function

    ''' <summary>
    ''' Runs once per returned WMI object. The ProcessorId property is read as text here.
    ''' </summary>
    Private Sub ManagementOptObserver_ObjectReady(ByVal sender As Object, ByVal obj As ObjectReadyEventArgs)
        '// collecting the processorID, which serves as the unique identifier for the system
        globalMObjekt = obj.NewObject
        Me.globalCPUId = globalMObjekt.Properties("processorID").Value.ToString()
    End Sub
    ''' <summary>
    ''' Fires when the whole WMI query finishes. Only then is globalCPUId final, which releases the
    ''' polling loop.
    ''' </summary>
    Private Sub ManagementObjectReady(ByVal sender As Object, ByVal obj As CompletedEventArgs)
        Me.static1 = True
    End Sub
    Private Function Hole(ByVal sName As String, Optional blognow As Boolean = False) As Boolean
        Try
            Dim domainusername As String = Environment.UserDomainName & "\" & Environment.UserName
            ' The '/' separators in this custom format are the culture's date separator, and the
            ' value changes every second. It feeds only the first and third hash segments, which
            ' the match never compares.
            Dim cstrDateTime As String = String.Format("{0:dd/MM/yyyy/HH/mm/ss}", Now())
            Dim hddID As String = ""
            Dim cpuID As String = ""

            If ((cpuID = "")) Then
                Dim oTime As New Random(DateAndTime.Now.Millisecond)
                '/#whyyy?
                Script.Wait(oTime.Next(100, 300))
                Dim ob As ManagementOperationObserver = New ManagementOperationObserver()
                AddHandler ob.ObjectReady, New ObjectReadyEventHandler(AddressOf ManagementOptObserver_ObjectReady)
                AddHandler ob.Completed, New CompletedEventHandler(AddressOf ManagementObjectReady)
                Me.static1 = False
                Dim query As New ManagementObjectSearcher("Select processorID From Win32_Processor")
                query.Get(ob)
                ' Blocks the script in 50 ms steps until the Completed handler runs. If the query
                ' never completes, this loop never exits.
                While ((Me.static1 = False))
                    Script.Wait(50)
                End While
                Script.Wait(100)
                cpuID = Me.globalCPUId
            End If
            If (System.IO.File.Exists(".\scripts\LorveTia.userID.txt") = False) OrElse (hddID = "") Then
                Try
                    Dim writer As System.IO.StreamWriter
                    writer = New System.IO.StreamWriter(".\scripts\LorveTia.userID.txt")
                    writer.Write((((((((domainusername + ".") + cpuID) + ".") + Environment.UserInteractive.ToString()) + ".") + Environment.Version.ToString())))
                    writer.Close()
                    writer.Dispose()
                Catch
                End Try
            End If
            Dim ColOfNums As GTA.Math.Vector3 = Me.getTargetedFace()
            ' The layout is SHA(64) + MD5(32) + MD5(32) + MD5(32), 160 characters in total. Offset
            ' 64 is the user/name hash and offset 128 is the CPU-derived hash.
            Dim ConcatStringTimeStamp As String = Me.returnSHA(cstrDateTime) + Me.returnMD5(domainusername + sName) + Me.returnMD5(cstrDateTime) + Me.returnMD5(Me.returnSHA(cpuID + "45gas65hj45"))
            ' Same as the line above, except the user name is stripped of accents first. The
            ' segment at offset 128 does not use the user name, so it equals the one above.
            Dim HashedConcatationStringTimeStamp As String = Me.returnSHA(cstrDateTime) + Me.returnMD5(Me.convertSpecial(domainusername) + sName) + Me.returnMD5(cstrDateTime) + Me.returnMD5(Me.returnSHA(cpuID + "45gas65hj45"))
            Dim dir As New System.IO.DirectoryInfo(".\")
            For Each file In dir.GetFiles("*.txt")
                Try
                    Dim content As String = My.Computer.FileSystem.ReadAllText(file.FullName)
                    ' Only the offset-128 segment decides the match. A file shorter than 160
                    ' characters makes Substring throw, and the catch below skips that file.
                    Dim lookForThis As String = ConcatStringTimeStamp.Substring(64, 32)
                    Dim lookForThis2 As String = ConcatStringTimeStamp.Substring(128, 32)
                    Dim inContent As String = content.Substring(64, 32)
                    Dim inContent2 As String = content.Substring(128, 32)
                    If (lookForThis2 = inContent2) Then
                        Me.bloaded = True
                        Return True
                    End If
                    lookForThis = HashedConcatationStringTimeStamp.Substring(64, 32)
                    lookForThis2 = HashedConcatationStringTimeStamp.Substring(128, 32)
                    ' Second test: the CPU-derived segment may appear anywhere in the file, not
                    ' just at offset 128.
                    If (content.Contains(lookForThis2)) Then
                        Me.bloaded = True
                        Return True
                    End If
                Catch ex As Exception
                End Try
            Next

        Catch ex As Exception
            ' Errors from WMI, hashing or directory listing end up here, and the method then
            ' returns False.
            THelper.logMsg(("Error activating: " + ex.Message), True, True, False)

        End Try
        Me.bloaded = False
        Return False
    End Function

    ''' <summary>
    ''' Works like Hole with two differences. sName is appended to the CPU hash input, so a key is
    ''' tied to both the machine and the mod name. It also scans .\scripts\ after the working
    ''' directory.
    ''' </summary>
    Private Function Hole_V2(ByVal sName As String, Optional blognow As Boolean = False) As Boolean
        Try
            Dim domainusername As String = Environment.UserDomainName & "\" & Environment.UserName
            Dim cstrDateTime As String = String.Format("{0:dd/MM/yyyy/HH/mm/ss}", Now())
            Dim hddID As String = ""
            Dim cpuID As String = ""

            If ((cpuID = "")) Then
                Dim oTime As New Random(DateAndTime.Now.Millisecond)
                '/#whyyy?
                Script.Wait(oTime.Next(100, 300))
                Dim ob As ManagementOperationObserver = New ManagementOperationObserver()
                AddHandler ob.ObjectReady, New ObjectReadyEventHandler(AddressOf ManagementOptObserver_ObjectReady)
                AddHandler ob.Completed, New CompletedEventHandler(AddressOf ManagementObjectReady)
                Me.static1 = False
                Dim query As New ManagementObjectSearcher("Select processorID From Win32_Processor")
                query.Get(ob)
                While ((Me.static1 = False))
                    Script.Wait(50)
                End While
                Script.Wait(100)
                cpuID = Me.globalCPUId
            End If
            If (System.IO.File.Exists(".\scripts\LorveTia.userID.txt") = False) OrElse (hddID = "") Then
                Try
                    Dim writer As System.IO.StreamWriter
                    writer = New System.IO.StreamWriter(".\scripts\LorveTia.userID.txt")
                    writer.Write(((domainusername + ".") & cpuID & "." & Environment.UserInteractive.ToString & "." & Environment.Version.ToString))
                    writer.Close()
                    writer.Dispose()
                Catch
                End Try
            End If
            Dim ColOfNums As GTA.Math.Vector3 = Me.getTargetedFace()
            ' Because sName is now inside the final MD5, a key file made for Hole does not match
            ' here for the same CPU.
            Dim ConcatStringTimeStamp As String = Me.returnSHA(cstrDateTime) & Me.returnMD5(domainusername & sName) & Me.returnMD5(cstrDateTime) & Me.returnMD5(Me.returnSHA(cpuID & "45gas65hj45" & sName))
            Dim HashedConcatationStringTimeStamp As String = Me.returnSHA(cstrDateTime) & Me.returnMD5(Me.convertSpecial(domainusername) & sName) & Me.returnMD5(cstrDateTime) & Me.returnMD5(Me.returnSHA(cpuID & "45gas65hj45" & sName))
            Dim dir As New System.IO.DirectoryInfo(".\")
            For Each file In dir.GetFiles("*.txt")
                Try
                    Dim content As String = My.Computer.FileSystem.ReadAllText(file.FullName)
                    Dim lookForThis As String = ConcatStringTimeStamp.Substring(64, 32)
                    Dim lookForThis2 As String = ConcatStringTimeStamp.Substring(128, 32)
                    Dim inContent As String = content.Substring(64, 32)
                    Dim inContent2 As String = content.Substring(128, 32)
                    If (lookForThis2 = inContent2) Then
                        Me.bloaded = True
                        Return True
                    End If
                    lookForThis = HashedConcatationStringTimeStamp.Substring(64, 32)
                    lookForThis2 = HashedConcatationStringTimeStamp.Substring(128, 32)
                    If (content.Contains(lookForThis2)) Then
                        Me.bloaded = True
                        Return True
                    End If
                Catch ex As Exception
                End Try
            Next


            ' Second pass over the scripts folder with the same two tests. The first match in
            ' either folder returns True immediately.
            dir = New System.IO.DirectoryInfo(".\scripts\")
            For Each file In dir.GetFiles("*.txt")
                Try
                    Dim content As String = My.Computer.FileSystem.ReadAllText(file.FullName)
                    Dim lookForThis As String = ConcatStringTimeStamp.Substring(64, 32)
                    Dim lookForThis2 As String = ConcatStringTimeStamp.Substring(128, 32)
                    Dim inContent As String = content.Substring(64, 32)
                    Dim inContent2 As String = content.Substring(128, 32)
                    If (lookForThis2 = inContent2) Then
                        Me.bloaded = True
                        Return True
                    End If
                    lookForThis = HashedConcatationStringTimeStamp.Substring(64, 32)
                    lookForThis2 = HashedConcatationStringTimeStamp.Substring(128, 32)
                    If (content.Contains(lookForThis2)) Then
                        Me.bloaded = True
                        Return True
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            THelper.logMsg(("Error activating: " + ex.Message), True, True, False)
        End Try
        Me.bloaded = False
        Return False
    End Function

    ''' <summary>
    ''' Shows a feed notification plus a 15000 ms subtitle, but only while bloaded is False. Call it
    ''' after construction.
    ''' </summary>
    Public Sub message(sName As String)
        If (bloaded = False) Then
            GTA.UI.Notify((sName + " mod is not activated, use link from readme.txt to do it..."))
            GTA.UI.ShowSubtitle((sName + " mod is not activated, use link from readme.txt to do it..."), 15000)
        End If
    End Sub

    ''' <summary>
    ''' Hole_V2 always runs first. Return exits when it succeeded or when bV2 is True (the default),
    ''' so the older Hole check runs only when bV2 is False and V2 found nothing.
    ''' </summary>
    Public Sub New(ByVal slInfo As String, Optional blognow As Boolean = False, Optional ByVal bV2 As Boolean = True)
        Hole_V2(slInfo, blognow)
        If (Me.bloaded = True) OrElse (bV2 = True) Then Return
        Hole(slInfo, blognow)
    End Sub
#Region "What do you SEE?"
#Region "Facing"

    ''' <summary>
    ''' With size 25, dimensions is (25, 50, 26), and that vector is returned every time, whatever
    ''' the game state.
    ''' </summary>
    Public Function getTargetedFace() As GTA.Math.Vector3
        Dim size As Double = 25
        Dim dimensions As New GTA.Math.Vector3(CSng(size), CSng(size * 2), CSng(size + 1))
        Dim TLC As GTA.Math.Vector3 = dimensions + GTA.Math.Vector3.Normalize(dimensions)
        Dim diff As GTA.Math.Vector2
        diff.X = CSng(dimensions.X * (1 / 2))
        diff.Y = dimensions.Y - dimensions.Z
        Return dimensions
    End Function

#End Region

#End Region
End Class
