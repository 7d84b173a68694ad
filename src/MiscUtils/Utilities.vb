' Four independent helpers live here. DOMAnimation turns positioning and TweenMax animation
' requests into JavaScript strings and runs them through g_WebUI; a tween with a completion
' callback is stored under a fresh GUID that is embedded in the script, and tweenCompleteCallback
' later takes that GUID to find and fire it. FTP wraps one FluentFTP client: the constructor sets
' credentials, connect must succeed before listing, transfer or delete calls do anything, and
' failures are caught and kept as a message for getLastError instead of being thrown. GlobalCache
' is a single shared key/value store for the whole process, and AjaxUtils splits a URI into an API
' path and a trailing method name.
Namespace MiscUtils
    Public Class DOMAnimation
        ''' <summary>
        ''' Member order matters: CInt(easingStyle) indexes _lstEasingStrings, so each member must
        ''' sit at the same position as its string in the constructor; for example ease_Power2_Out
        ''' is 10, which selects "Power2.easeOut".
        ''' </summary>
        Public Enum EasingStyles
            ease_Power0_None
            ease_Power0_In
            ease_Power0_Out
            ease_Power0_InOut
            ease_Power1_None
            ease_Power1_In
            ease_Power1_Out
            ease_Power1_InOut
            ease_Power2_None
            ease_Power2_In
            ease_Power2_Out
            ease_Power2_InOut
            ease_Power3_None
            ease_Power3_In
            ease_Power3_Out
            ease_Power3_InOut
            ease_Power4_None
            ease_Power4_In
            ease_Power4_Out
            ease_Power4_InOut
        End Enum

        ''' <summary>
        ''' Receives the selector and custom string that were recorded when the tween was started.
        ''' </summary>
        Delegate Sub OnTweenComplete(selector As String, customParamString As String)

        ''' <summary>
        ''' One pending completion per entry, held in _dicOnCompleteCallbacks until
        ''' tweenCompleteCallback runs it.
        ''' </summary>
        Public Class OnTweenCompleteParams
            Public selector As String = ""
            Public uuid As String = ""
            Public customParamString As String = ""
            Public callback As OnTweenComplete = Nothing
        End Class

        ''' <summary>
        ''' Keyed by a GUID string; entries are added when a tween with a callback starts and
        ''' removed only after that callback runs, so a tween that never reports completion leaves
        ''' its entry here.
        ''' </summary>
        Private ReadOnly _dicOnCompleteCallbacks As New Dictionary(Of String, OnTweenCompleteParams)
        ''' <summary>Set by WindowStateChanged when the window changes state.</summary>
        Friend _secondPassPositionAdjust As Boolean
        ''' <summary>
        ''' TweenMax easing names, in the same order as the EasingStyles members.
        ''' </summary>
        Private ReadOnly _lstEasingStrings As New List(Of String)

        ''' <summary>
        ''' Fills exactly twenty names, one for each EasingStyles member, so any enum value cast to
        ''' Integer is a valid index.
        ''' </summary>
        Sub New()
            _lstEasingStrings.Add("Power0.easeNone")
            _lstEasingStrings.Add("Power0.easeIn")
            _lstEasingStrings.Add("Power0.easeOut")
            _lstEasingStrings.Add("Power0.easeInOut")
            _lstEasingStrings.Add("Power1.easeNone")
            _lstEasingStrings.Add("Power1.easeIn")
            _lstEasingStrings.Add("Power1.easeOut")
            _lstEasingStrings.Add("Power1.easeInOut")
            _lstEasingStrings.Add("Power2.easeNone")
            _lstEasingStrings.Add("Power2.easeIn")
            _lstEasingStrings.Add("Power2.easeOut")
            _lstEasingStrings.Add("Power2.easeInOut")
            _lstEasingStrings.Add("Power3.easeNone")
            _lstEasingStrings.Add("Power3.easeIn")
            _lstEasingStrings.Add("Power3.easeOut")
            _lstEasingStrings.Add("Power3.easeInOut")
            _lstEasingStrings.Add("Power4.easeNone")
            _lstEasingStrings.Add("Power4.easeIn")
            _lstEasingStrings.Add("Power4.easeOut")
            _lstEasingStrings.Add("Power4.easeInOut")
        End Sub

        ''' <summary>
        ''' The selector is placed inside single-quoted JavaScript strings, so it must not contain a
        ''' single quote; selector "#box" with x 10 and y 20 yields "$('#box').css('left', '10px');
        ''' $('#box').css('top', '20px');".
        ''' </summary>
        Public Sub setElementPositionAbsolute(selector As String, pos As ElementPos)
            Dim js As String = String.Format("$('{0}').css('left', '{1}px'); " +
                                             "$('{2}').css('top', '{3}px');",
                                             selector, pos.x,
                                             selector, pos.y)
            g_WebUI.executeJavaScript(js)
        End Sub

        ''' <summary>
        ''' Asks jQuery for position(), which is relative to the element's offset parent, and
        ''' returns Nothing when the script evaluates to nothing, for instance when the selector
        ''' matches no element.
        ''' </summary>
        Public Async Function getElementPositionAbsolute(selector As String) As Task(Of ElementPos)
            Dim pos As ElementPos = Nothing

            Dim js As String = String.Format("$('{0}').position()", selector)
            Dim rtn As Object = Await g_WebUI.evaluateJavaScript(js)

            Dim res As New ElementPos
            If rtn IsNot Nothing Then
                ' Members are read by late binding on the returned object; CInt rounds half to
                ' even, so 10.5 becomes 10 and 11.5 becomes 12.
                res.x = CInt(rtn.left)
                res.y = CInt(rtn.top)
                pos = res
            Else
                pos = Nothing
            End If
            Return pos
        End Function

        ''' <summary>
        ''' Does nothing at all unless g_WebUI._useEmbeddedLibrariesAndCSS is set; varsTo is the
        ''' body of a TweenMax vars object, with or without its outer braces.
        ''' </summary>
        Public Sub tweenTo(selector As String, duration As Double, varsTo As String,
                           Optional ByVal easingStyle As EasingStyles = EasingStyles.ease_Power0_None,
                           Optional ByVal customParamString As String = "",
                           Optional ByVal onComplete As OnTweenComplete = Nothing)
            If g_WebUI._useEmbeddedLibrariesAndCSS Then
                ' Braces are stripped only when the text starts with "{", but then every brace
                ' goes, including nested ones; "{x: 100}" becomes "x: 100", while "x: 100" is left
                ' unchanged.
                If varsTo.StartsWith("{"c) Then
                    varsTo = varsTo.Replace("{", "")
                    varsTo = varsTo.Replace("}", "")
                End If
                ' An ease written into varsTo wins over easingStyle; otherwise one is appended,
                ' for example "x: 100" with ease_Power1_In becomes "x: 100, ease: Power1.easeIn".
                ' Both branches give the same text for ease_Power0_None, because index 0 is
                ' "Power0.easeNone".
                If Not varsTo.Contains("ease:") AndAlso easingStyle = EasingStyles.ease_Power0_None Then
                    varsTo = String.Format("{0}, ease: Power0.easeNone", varsTo)
                ElseIf Not varsTo.Contains("ease:") AndAlso easingStyle <> EasingStyles.ease_Power0_None Then
                    varsTo = String.Format("{0}, ease: {1}", varsTo, _lstEasingStrings(CInt(easingStyle)))
                End If

                If onComplete IsNot Nothing Then
                    Dim onCompleteParams As New OnTweenCompleteParams
                    Dim uuid As String = Guid.NewGuid().ToString()
                    onCompleteParams.selector = selector
                    onCompleteParams.callback = onComplete
                    onCompleteParams.uuid = uuid
                    onCompleteParams.customParamString = customParamString
                    ' A new GUID per call keeps Add from meeting a duplicate key even when the
                    ' same selector is tweened repeatedly.
                    _dicOnCompleteCallbacks.Add(uuid, onCompleteParams)

                    ' Doubled braces are literal braces in String.Format, giving for example "{x:
                    ' 100, ease: Power0.easeNone, onComplete: _e.tweenComplete,
                    ' onCompleteParams:['#box','<guid>', '']}". The selector and customParamString
                    ' sit inside single quotes, so neither may contain one.
                    varsTo = String.Format("{{{0}, onComplete: _e.tweenComplete, onCompleteParams:['{1}','{2}', '{3}']}}",
                                              varsTo, onCompleteParams.selector, onCompleteParams.uuid, customParamString)

                    ' clearProps removes the inline transform first, so the tween starts from an
                    ' untransformed element rather than from where an earlier tween left it.
                    Dim js2 As String = String.Format("TweenMax.set('{0}', {{clearProps: 'transform'}});", selector)
                    g_WebUI.executeJavaScript(js2)

                    ' TweenMax takes the duration in seconds.
                    Dim js As String = String.Format("TweenMax.to('{0}', {1}, {2});", selector, duration, varsTo)
                    g_WebUI.executeJavaScript(js)
                Else
                    ' Without a callback only the outer braces are restored; nothing is registered
                    ' and no completion is reported back.
                    varsTo = String.Format("{{{0}}}", varsTo)
                    Dim js2 As String = String.Format("TweenMax.set('{0}', {{clearProps: 'transform'}});", selector)
                    g_WebUI.executeJavaScript(js2)

                    Dim js As String = String.Format("TweenMax.to('{0}', {1}, {2});", selector, duration, varsTo)
                    g_WebUI.executeJavaScript(js)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Works like tweenTo with explicit starting values; the ease and the completion hook go
        ''' only into varsTo, since TweenMax reads them from the destination vars of fromTo.
        ''' </summary>
        Public Sub tweenFromTo(selector As String, duration As Double, varsFrom As String, varsTo As String,
                               Optional ByVal easingStyle As EasingStyles = EasingStyles.ease_Power0_None,
                               Optional ByVal customParamString As String = "",
                               Optional ByVal onComplete As OnTweenComplete = Nothing)
            If g_WebUI._useEmbeddedLibrariesAndCSS Then
                If varsTo.StartsWith("{"c) Then
                    varsTo = varsTo.Replace("{", "")
                    varsTo = varsTo.Replace("}", "")
                End If
                ' Same brace stripping as varsTo, with the same loss of nested braces.
                If varsFrom.StartsWith("{"c) Then
                    varsFrom = varsFrom.Replace("{", "")
                    varsFrom = varsFrom.Replace("}", "")
                End If

                If Not varsTo.Contains("ease:") AndAlso easingStyle = EasingStyles.ease_Power0_None Then
                    varsTo = String.Format("{0}, ease: Power0.easeNone", varsTo)
                ElseIf Not varsTo.Contains("ease:") AndAlso easingStyle <> EasingStyles.ease_Power0_None Then
                    varsTo = String.Format("{0}, ease: {1}", varsTo, _lstEasingStrings(CInt(easingStyle)))
                End If

                If onComplete IsNot Nothing Then
                    Dim onCompleteParams As New OnTweenCompleteParams
                    Dim uuid As String = Guid.NewGuid().ToString()
                    onCompleteParams.selector = selector
                    onCompleteParams.callback = onComplete
                    onCompleteParams.uuid = uuid
                    onCompleteParams.customParamString = customParamString
                    _dicOnCompleteCallbacks.Add(uuid, onCompleteParams)

                    varsTo = String.Format("{{{0}, onComplete: _e.tweenComplete, onCompleteParams:['{1}','{2}', '{3}']}}",
                                           varsTo, onCompleteParams.selector, onCompleteParams.uuid, customParamString)
                    ' The starting vars get braces back but never an ease or callback.
                    varsFrom = String.Format("{{{0}}}", varsFrom)

                    Dim js2 As String = String.Format("TweenMax.set('{0}', {{clearProps: 'transform'}});", selector)
                    g_WebUI.executeJavaScript(js2)

                    ' Arguments go in TweenMax.fromTo order: target, duration, from vars, to vars.
                    Dim js As String = String.Format("TweenMax.fromTo('{0}', {1}, {2}, {3});", selector, duration, varsFrom, varsTo)
                    g_WebUI.executeJavaScript(js)
                Else
                    varsFrom = String.Format("{{{0}}}", varsFrom)
                    varsTo = String.Format("{{{0}}}", varsTo)

                    Dim js2 As String = String.Format("TweenMax.set('{0}', {{clearProps: 'transform'}});", selector)
                    g_WebUI.executeJavaScript(js2)

                    Dim js As String = String.Format("TweenMax.fromTo('{0}', {1}, {2}, {3});", selector, duration, varsFrom, varsTo)
                    g_WebUI.executeJavaScript(js)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Applies values immediately with no ease, callback or clearProps step, and is likewise
        ''' skipped when embedded libraries are off.
        ''' </summary>
        Sub tweenSet(selector As String, varsSet As String)
            If g_WebUI._useEmbeddedLibrariesAndCSS Then
                If varsSet.StartsWith("{"c) Then
                    varsSet = varsSet.Replace("{", "")
                    varsSet = varsSet.Replace("}", "")
                End If

                Dim js As String = String.Format("TweenMax.set('{0}', {{{1}}});", selector, varsSet)
                g_WebUI.executeJavaScript(js)
            End If
        End Sub

        ''' <summary>
        ''' Runs the callback stored under uuid; an unknown uuid, a repeated call after removal, or
        ''' disabled embedded libraries make it a no-op. The invocation is queued with
        ''' runOnUIThread, and the entry is removed only after the callback returns, so a throwing
        ''' callback leaves its entry in place.
        ''' </summary>
        Friend Sub tweenCompleteCallback(uuid As String)
            If g_WebUI._useEmbeddedLibrariesAndCSS Then
                If _dicOnCompleteCallbacks.ContainsKey(uuid) Then
                    g_WebUI.runOnUIThread(Sub()
                                              _dicOnCompleteCallbacks(uuid).callback.Invoke(_dicOnCompleteCallbacks(uuid).selector, _dicOnCompleteCallbacks(uuid).customParamString)
                                              _dicOnCompleteCallbacks.Remove(uuid)
                                          End Sub)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Report is exposed through IProgress so that FluentFTP progress ticks reach the delegate
    ''' supplied to the current transfer.
    ''' </summary>
    Public Class FTP
        Implements IProgress(Of FluentFTP.FtpProgress)

        ''' ################################
        ''' ################################
        ''' Variables ##################
        ''' ################################
        ''' ################################
        Dim _hostName As String = ""
        Dim _userName As String = ""
        Dim _password As String = ""
        ''' <summary>
        ''' Created with its credentials in the constructor and reused for every call; it is not
        ''' connected until connect succeeds.
        ''' </summary>
        Dim _FTPClient As FluentFTP.FtpClient = Nothing
        ''' <summary>
        ''' Changed only by connect and disconnect and checked by every operation; it does not
        ''' follow a connection dropped by the server.
        ''' </summary>
        Dim _connected As Boolean = False
        ''' <summary>
        ''' Replaced at the start of each download or upload and kept afterwards, so Report always
        ''' uses the delegate from the most recent transfer.
        ''' </summary>
        Dim _progressDelegate As DownloadProgressDelegate = Nothing
        ''' <summary>
        ''' Cleared at the start of each public operation, so it only describes the latest call.
        ''' </summary>
        Dim _lastError As String = ""

        ''' ################################
        ''' ################################
        ''' Enumerations ###############
        ''' ################################
        ''' ################################
        Public Enum FTPFileTypes
            ''' <summary>
            ''' Values start at 1, so a FTPFileDetails whose type was never assigned holds 0 and
            ''' matches neither member.
            ''' </summary>
            type_Folder = 1
            type_File = 2
        End Enum

        ''' ################################
        ''' ################################
        ''' Classes ####################
        ''' ################################
        ''' ################################
        Public Class FTPFileDetails
            ''' <summary>
            ''' Filled in dir from the matching FluentFTP listing item.
            ''' </summary>
            Public type As FTPFileTypes
            Public name As String = ""
            Public dateCreated As DateTime
            Public dateModified As DateTime
            Public size As Long
        End Class

        ''' ################################
        ''' ################################
        ''' Delegates ##################
        ''' ################################
        ''' ################################
        Delegate Sub DownloadProgressDelegate(progress As String, transferSpeed As String, eta As String)

        ''' ################################
        ''' ################################
        ''' Constructors ###############
        ''' ################################
        ''' ################################
        Public Sub New(ByVal hostName As String, ByVal userName As String, ByVal password As String)
            ' Stores the settings and prepares the client but does not connect.
            _hostName = hostName
            _userName = userName
            _password = password
            _FTPClient = New FluentFTP.FtpClient(_hostName)
            _FTPClient.Credentials = New System.Net.NetworkCredential(_userName, _password)
        End Sub

        ''' ################################
        ''' ################################
        ''' Public Function ############
        ''' ################################
        ''' ################################
        Public Function connect() As Boolean
            ' Returns the new connection state; on failure the exception message is kept for
            ' getLastError.
            _lastError = ""
            Try
                _FTPClient.Connect()
                _connected = True
            Catch ex As Exception
                _lastError = ex.Message
                _connected = False
            End Try
            Return _connected
        End Function
        ''' <summary>
        ''' _connected is cleared before Disconnect, so the object counts as disconnected even if
        ''' Disconnect throws; that exception is swallowed and leaves _lastError empty.
        ''' </summary>
        Public Sub disconnect()
            _lastError = ""
            Try
                If _FTPClient IsNot Nothing AndAlso _connected Then
                    _connected = False
                    _FTPClient.Disconnect()
                End If
            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Returns an empty list both when not connected (no error message) and when the listing
        ''' fails (message kept), so check getLastError to tell them apart; listing items other than
        ''' directories and files, such as links, are skipped.
        ''' </summary>
        Public Function dir(ByVal path As String) As List(Of FTPFileDetails)
            _lastError = ""
            Dim list As New List(Of FTPFileDetails)
            Try
                If _connected Then
                    Dim listing As FluentFTP.FtpListItem() = _FTPClient.GetListing(path)
                    For Each item In listing
                        If item.Type = FluentFTP.FtpObjectType.Directory OrElse item.Type = FluentFTP.FtpObjectType.File Then
                            Dim i As New FTPFileDetails()
                            If item.Type = FluentFTP.FtpObjectType.Directory Then
                                i.type = FTPFileTypes.type_Folder
                            ElseIf item.Type = FluentFTP.FtpObjectType.File Then
                                i.type = FTPFileTypes.type_File
                            End If
                            i.name = item.Name
                            i.size = item.Size
                            i.dateModified = item.Modified
                            i.dateCreated = item.Created
                            list.Add(i)
                        End If
                    Next
                End If
            Catch ex As Exception
                _lastError = ex.Message
            End Try
            Return list
        End Function
        ''' <summary>
        ''' FluentFTP takes the local path first. An existing local file is resumed rather than
        ''' overwritten, and no verification runs after transfer. Returns False without an error
        ''' message when not connected.
        ''' </summary>
        Public Function downloadFile(ByVal remoteFilePath As String, ByVal localFilePath As String, Optional ByVal progress As DownloadProgressDelegate = Nothing) As Boolean
            _lastError = ""
            Try
                If _connected Then
                    _progressDelegate = progress
                    ' The lambda forwards each progress tick to Report, which formats it for the
                    ' delegate stored just above.
                    Return _FTPClient.DownloadFile(localFilePath, remoteFilePath, FluentFTP.FtpLocalExists.Resume, FluentFTP.FtpVerify.None, (Sub(value As FluentFTP.FtpProgress) Me.Report(value)))
                Else
                    Return False
                End If
            Catch ex As Exception
                _lastError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' An existing remote file is overwritten; the False argument means missing remote folders
        ''' are not created, so the target directory must already exist.
        ''' </summary>
        Public Function uploadFile(ByVal remoteFilePath As String, ByVal localFilePath As String, Optional ByVal progress As DownloadProgressDelegate = Nothing) As Boolean
            _lastError = ""
            Try
                If _connected Then
                    _progressDelegate = progress
                    Return _FTPClient.UploadFile(localFilePath, remoteFilePath, FluentFTP.FtpRemoteExists.Overwrite, False, FluentFTP.FtpVerify.None, (Sub(value As FluentFTP.FtpProgress) Me.Report(value)))
                Else
                    Return False
                End If
            Catch ex As Exception
                _lastError = ex.Message
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Formats each tick; progress 42.567 becomes "42.57%" and an ETA of 75 seconds becomes
        ''' "00:01:15". The hh specifier shows only the hours part of the TimeSpan, so days are
        ''' dropped. Each tick also clears _lastError.
        ''' </summary>
        Public Sub Report(value As FluentFTP.FtpProgress) Implements IProgress(Of FluentFTP.FtpProgress).Report
            _lastError = ""
            If Not _progressDelegate Is Nothing Then
                Dim eta As String = ""
                Dim progress = String.Format("{0}%", FormatNumber(value.Progress, 2))
                Dim transferSpeed = value.TransferSpeedToString()
                eta = value.ETA.ToString("hh\:mm\:ss")
                _progressDelegate(progress, transferSpeed, eta)
            End If
        End Sub

        ''' <summary>
        ''' Passing True asks FluentFTP to create any missing parent folders along the path.
        ''' </summary>
        Public Function createDir(ByVal dir As String) As Boolean
            _lastError = ""
            If _connected Then
                Try
                    _FTPClient.CreateDirectory(dir, True)
                    Return True
                Catch ex As Exception
                    _lastError = ex.Message
                    Return False
                End Try
            Else
                Return False
            End If
        End Function
        ''' <summary>
        ''' Recursive with AllFiles lists and deletes the folder's contents, hidden entries
        ''' included, before removing the folder itself.
        ''' </summary>
        Public Function deleteDir(ByVal dir As String) As Boolean
            _lastError = ""
            If _connected Then
                Try
                    _FTPClient.DeleteDirectory(dir, FluentFTP.FtpListOption.Recursive Or FluentFTP.FtpListOption.AllFiles)
                    Return True
                Catch ex As Exception
                    _lastError = ex.Message
                    Return False
                End Try
            Else
                Return False
            End If
        End Function
        Public Function deleteFile(ByVal path As String) As Boolean
            _lastError = ""
            If _connected Then
                Try
                    _FTPClient.DeleteFile(path)
                    Return True
                Catch ex As Exception
                    _lastError = ex.Message
                    Return False
                End Try
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Holds the message from the most recent failed call; it is empty after a success and
        ''' after calls that returned False only because there was no connection.
        ''' </summary>
        Public Function getLastError() As String
            Return _lastError
        End Function
    End Class

    ''' <summary>
    ''' Stored objects are shared by every caller in the process and stay until overwritten or
    ''' flushed. Keys are matched case-sensitively, except in flushByPartialKey.
    ''' </summary>
    Public Class GlobalCache

        ''' ################################
        ''' ################################
        ''' Variables ##################
        ''' ################################
        ''' ################################
        Private Shared ReadOnly objects As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

        ''' ################################
        ''' ################################
        ''' Public Function ############
        ''' ################################
        ''' ################################
        Public Shared Sub add(ByVal key As String, ByVal value As Object)
            ' Inserts or replaces, so add never fails on a duplicate key.
            If objects.ContainsKey(key) Then
                objects(key) = value
            Else
                objects.Add(key, value)
            End If
        End Sub
        ''' <summary>
        ''' Missing keys return Nothing, which cannot be told apart from a stored Nothing; use
        ''' exists for that.
        ''' </summary>
        Public Shared Function fetch(ByVal key As String) As Object
            If objects.ContainsKey(key) Then
                Return objects(key)
            Else
                Return Nothing
            End If
        End Function

        Public Shared Function exists(ByVal key As String) As Boolean
            Return objects.ContainsKey(key)
        End Function

        ''' <summary>
        ''' Keys are gathered first and removed afterwards, because removing from a Dictionary while
        ''' enumerating it throws. The match ignores case, so "User" flushes both "user_1" and
        ''' "CurrentUser".
        ''' </summary>
        Public Shared Sub flushByPartialKey(forceClearParialKey As String)
            Dim keyList As List(Of String) = New List(Of String)
            For Each item As KeyValuePair(Of String, Object) In objects
                If item.Key.ToLower.Contains(forceClearParialKey.ToLower) Then
                    keyList.Add(item.Key)
                End If
            Next
            For Each key As String In keyList
                objects.Remove(key)
            Next
        End Sub
    End Class

    Public Class AjaxUtils
        Sub New()

        End Sub

        ''' <summary>
        ''' Lowercases the URI and splits off the last segment: "/Api/Users/Get" gives method "get"
        ''' and api "/api/users". Without a slash the whole lowercased URI becomes the method and
        ''' api stays empty. Both ByRef results are written in each path.
        ''' </summary>
        Sub getAPIInfo(uri As String, ByRef api As String, ByRef method As String)
            api = ""
            uri = uri.ToLower
            If uri.Contains("/") Then
                Dim p() As String = uri.Split("/")
                method = p(UBound(p))
                api = uri.Replace(String.Format("/{0}", method), "")
            Else
                method = uri
            End If
        End Sub
    End Class
End Namespace
