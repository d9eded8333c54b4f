Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Windows.Forms
Imports DirectShowLib
Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' Wraps one filter graph that plays a single media file. OpenMedia must succeed before the other
''' members do anything; until then most calls land in their own empty Catch and return defaults.
''' Failures in Play, SetRate and CloseMedia raise MedClose instead of throwing to the caller.
''' </summary>
Public Class MediaPlayer

    ''' <summary>
    ''' The only COM object this class creates. The four interface fields below are casts of this
    ''' same object, so releasing it in CloseInterfaces releases all of them together.
    ''' </summary>
    Private graphBuilder As IGraphBuilder
    ''' <summary>
    ''' Public so callers can drive the graph directly. It is Nothing until OpenMedia succeeds,
    ''' which is why Pause and Stop test for Nothing.
    ''' </summary>
    Public mediaControl As IMediaControl
    ''' <summary>
    ''' Volume and balance use this interface. Its scale runs from -10000 (silent) to 0 (full) for
    ''' volume, and from -10000 to 10000 for balance, which is where volumeRange comes from.
    ''' </summary>
    Public basicAudio As IBasicAudio
    ''' <summary>
    ''' Used only by SeekTo. Positions here are in reference-time units (100 ns by default), unlike
    ''' mediaPosition, which reports seconds.
    ''' </summary>
    Private mediaSeeking As IMediaSeeking
    ''' <summary>
    ''' Reports duration and position as Double seconds. GetDuration, GetPosition, IsFinished and
    ''' SetRate all go through it.
    ''' </summary>
    Public mediaPosition As IMediaPosition
    ''' <summary>
    ''' Path of the open file. It is reset to Nothing when OpenMedia fails, and Play then does
    ''' nothing.
    ''' </summary>
    Public mediaFile As String
    ''' <summary>
    ''' Raised from Play, SetRate and CloseMedia when the graph call throws. It is the only way
    ''' those failures reach the owner.
    ''' </summary>
    Private Event MedClose As MediaClosedHandler
    ''' <summary>
    ''' Set only after mediaControl.Run succeeds. Pause, Stop and IsFinished clear it, and
    ''' IsFinished reads it to decide whether a frozen position means playback has ended.
    ''' </summary>
    Public isRunning As Boolean
    ''' <summary>
    ''' Scale factor of 10000, assigned in OpenMedia. It maps coefficients to the audio interface's
    ''' integer range, for example 0.5 becomes 5000.
    ''' </summary>
    Private volumeRange As Integer
    ''' <summary>
    ''' Position seen by the previous IsFinished call. Comparing against it detects a running graph
    ''' whose position has stopped moving.
    ''' </summary>
    Private lastPosition As Double

    ''' <summary>
    ''' Builds a fresh graph for pFile and returns True, or returns False on any error. RenderFile
    ''' picks and connects every filter the file needs, so no filters are added by hand.
    ''' </summary>
    Public Function OpenMedia(ByVal pFile As String) As Boolean
        Try
            mediaFile = pFile
            graphBuilder = CType(New FilterGraph, IGraphBuilder)
            ' ThrowExceptionForHR turns a failing HRESULT into an exception, so a file that cannot
            ' be rendered lands in the Catch below instead of returning silently.
            DsError.ThrowExceptionForHR(graphBuilder.RenderFile(mediaFile, Nothing))
            ' These casts query the same graph object for its other interfaces; no further objects
            ' are created.
            mediaControl = CType(graphBuilder, IMediaControl)
            basicAudio = CType(graphBuilder, IBasicAudio)
            mediaSeeking = CType(graphBuilder, IMediaSeeking)
            mediaPosition = CType(graphBuilder, IMediaPosition)
            ' Set only on success, so volume and balance scaling stay zero until a file has
            ' opened.
            volumeRange = 10000
            Return True
        Catch ex As Exception
            ' Clearing the path makes a later Play a no-op instead of running a half-built graph.
            mediaFile = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Starts or resumes playback. It rewinds first when asked, or when the previous run has
    ''' already reached its end.
    ''' </summary>
    Public Sub Play(ByVal bFromStart As Boolean)
        ' VB treats Nothing and "" as equal in string comparison, so an empty path is also skipped
        ' here.
        If mediaFile <> Nothing Then
            Try
                ' IsFinished has side effects: it updates lastPosition and may clear isRunning.
                ' Calling it here also refreshes the stall check before Run starts.
                If bFromStart OrElse IsFinished() Then SeekTo(0)
                ' isRunning is set only after Run returns success. A failed Run raises MedClose
                ' and leaves the flag as it was.
                DsError.ThrowExceptionForHR(mediaControl.Run())
                isRunning = True
            Catch ex As Exception
                RaiseEvent MedClose()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Moves the current position to pPos, given in IMediaSeeking units, so 0 means the start. The
    ''' stop flag carries no positioning bits, so only the current position changes; errors are
    ''' ignored.
    ''' </summary>
    Public Sub SeekTo(ByVal pPos As Double)
        Try
            ' CLng rounds the Double to the nearest whole unit before it is passed to the graph.
            mediaSeeking.SetPositions(CLng(pPos), AMSeekingSeekingFlags.AbsolutePositioning, CLng(pPos), AMSeekingSeekingFlags.NoFlush)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The flag is cleared before the call so that, even if the graph is missing or Pause fails,
    ''' IsFinished no longer treats the stream as running.
    ''' </summary>
    Public Sub Pause()
        isRunning = False
        Try
            If mediaControl IsNot Nothing Then mediaControl.Pause()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Bracketed because Stop is a VB keyword. Like Pause, it clears isRunning first and ignores
    ''' graph errors.
    ''' </summary>
    Public Sub [Stop]()
        isRunning = False
        Try
            If mediaControl IsNot Nothing Then mediaControl.Stop()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns the length in seconds, or 0 when no graph is open or the call fails.
    ''' </summary>
    Public Function GetDuration() As Double
        Dim duration As Double = 0
        Try
            mediaPosition.get_Duration(duration)
        Catch ex As Exception
        End Try
        Return duration
    End Function

    ''' <summary>
    ''' Returns the current position in seconds, or 0 when no graph is open or the call fails.
    ''' </summary>
    Public Function GetPosition() As Double
        Dim position As Double = 0
        Try
            mediaPosition.get_CurrentPosition(position)
        Catch ex As Exception
        End Try
        Return position
    End Function

    ''' <summary>
    ''' pBalanceCoef runs from -1 (left) to 1 (right). For example, -0.25 times 10000 gives -2500.
    ''' Errors are ignored.
    ''' </summary>
    Public Sub SetBalance(ByVal pBalanceCoef As Double)
        Try
            basicAudio.put_Balance(CInt(pBalanceCoef * volumeRange))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' pVolumeCoef runs from 0 (silent) to 1 (full). For example, 0.7 maps to 0.7*10000-10000 =
    ''' -3000. The write is skipped when the current level is already within 0.001 of the target.
    ''' </summary>
    Public Sub SetVolume(ByVal pVolumeCoef As Double)
        Try
            ' GetVolume converts the device level back to a coefficient, so the 0.001 tolerance is
            ' measured in coefficient units, not device units.
            If System.Math.Abs(GetVolume() - pVolumeCoef) > 0.001 Then basicAudio.put_Volume(CInt(pVolumeCoef * volumeRange - volumeRange))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Inverse of SetVolume: a device level of -3000 gives 1 + (-3000/10000) = 0.7. If the read
    ''' fails, volume stays 0 and the result is 1.
    ''' </summary>
    Public Function GetVolume() As Double
        Dim volume As Integer = 0
        Try
            basicAudio.get_Volume(volume)
        Catch ex As Exception
        End Try
        Return 1 + volume / volumeRange
    End Function

    ''' <summary>
    ''' Reports True when the position has reached the duration, or when the graph is marked running
    ''' but the position has not moved since the last call. It also returns True when no graph is
    ''' open or any read throws.
    ''' </summary>
    Public Function IsFinished() As Boolean
        Try
            If mediaPosition Is Nothing Then
                Return True
            End If
            Dim duration As Double = 0
            Dim position As Double = 0
            mediaPosition.get_Duration(duration)
            mediaPosition.get_CurrentPosition(position)
            ' Reaching or passing the reported duration counts as finished, whatever the running
            ' flag says.
            Dim finished As Boolean = position >= duration
            ' Stall check. Two calls that both read 12.3 s while isRunning is True report finished
            ' on the second one, so callers must space their calls far enough apart for playback
            ' to advance.
            If Not finished AndAlso isRunning Then finished = (lastPosition = position)
            ' Stored on every call, finished or not, so the next call compares against this
            ' reading.
            lastPosition = position
            If finished Then isRunning = False
            Return finished
        Catch ex As Exception
            ' Any failure reading the position is treated as end of playback, and isRunning is
            ' cleared to match.
            isRunning = False
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Sets the playback speed as a multiplier, where 1.0 is normal. A failing HRESULT raises
    ''' MedClose.
    ''' </summary>
    Public Sub SetRate(ByVal NewRate As Double)
        Try
            DsError.ThrowExceptionForHR(mediaPosition.put_Rate(NewRate))
        Catch ex As Exception
            RaiseEvent MedClose()
        End Try
    End Sub

    ''' <summary>
    ''' Tears down the current graph. Any error that escapes CloseInterfaces raises MedClose.
    ''' </summary>
    Public Sub CloseMedia()
        Try
            CloseInterfaces()
        Catch ex As Exception
            RaiseEvent MedClose()
        End Try
    End Sub

    ''' <summary>
    ''' The interface fields are set to Nothing before ReleaseComObject, so no member can reach the
    ''' released object. GC.Collect then encourages the remaining wrappers to be finalized.
    ''' </summary>
    Private Sub CloseInterfaces()
        Try
            mediaSeeking = Nothing
            mediaPosition = Nothing
            mediaControl = Nothing
            basicAudio = Nothing
            ' When no graph was ever opened, graphBuilder is Nothing and this call throws. The
            ' empty Catch absorbs that, so the method is also callable before OpenMedia.
            Marshal.ReleaseComObject(graphBuilder)
            graphBuilder = Nothing
            GC.Collect()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs a licensing flow inside the game script. It builds a machine id from WMI queries, talks
    ''' to a server over HTTP with a primary/backup fallback, keeps settings in an INI file, and
    ''' draws a modal overlay each frame from ShowLicenseMenu or ShowMainMenu. Each HTTP exchange
    ''' goes BeginDownload, then WaitForDownload, then read downloadResult; WaitForDownload blocks
    ''' the script with Script.Wait until a reply or the timeout. LoadDictionary, or LoadConfig,
    ''' must run once before the per-frame menus can leave loadState at -2.
    ''' </summary>
    Public Class LicenseManager

        ''' <summary>
        ''' Cleared whenever the machine id is recomputed.
        ''' </summary>
        Private filesListed As Boolean
        ''' <summary>
        ''' MD5 text built by ComputeMachineId. It is sent to the server only after Scramble has
        ''' interleaved random characters into it, and callers test it for "" to decide on a
        ''' synchronous retry.
        ''' </summary>
        Private machineId As String
        ''' <summary>
        ''' Result of parsing serverResponse in LoadDictionary or LoadConfig: -2 means not loaded or
        ''' invalid, -1 is set by the second and third prefix branches, and 0 is set by the first
        ''' branch or by a check interval of -1. The menus return False immediately whenever it is
        ''' 0.
        ''' </summary>
        Private loadState As Double
        ''' <summary>
        ''' Minute mark of the last periodic check. Together with minuteMark it stops the check from
        ''' firing on every frame within the same minute.
        ''' </summary>
        Private lastCheckMinute As Double
        ''' <summary>
        ''' True once a check has started the overlay. The menu functions return this value, and it
        ''' is cleared only by the 50-second activation timeout.
        ''' </summary>
        Private isActive As Boolean
        ''' <summary>
        ''' Process CPU seconds recorded when SubmitKey succeeded. The menu compares against it to
        ''' run the 50-second countdown.
        ''' </summary>
        Private activationStartSeconds As Integer
        Private showOverlay As Boolean
        ''' <summary>
        ''' Set by SubmitKey on success. While True the menus show the countdown and skip re-running
        ''' the check.
        ''' </summary>
        Private isActivating As Boolean
        ''' <summary>
        ''' Set after StartTrial opens the trial page, and cleared by every SubmitKey outcome. While
        ''' set, the overlay asks for F and the player is not interrupted again.
        ''' </summary>
        Private awaitingKey As Boolean
        ''' <summary>
        ''' Declared here but not used by any member in this class.
        ''' </summary>
        Private lastCheckTime As Date
        ''' <summary>
        ''' Makes the next menu call run the check regardless of the minute mark, and is cleared
        ''' when that check runs.
        ''' </summary>
        Private forceCheck As Boolean
        ''' <summary>
        ''' Keeps the overlay up on every menu call until loadState becomes 0, the account page
        ''' opens, or Back is pressed.
        ''' </summary>
        Private lockPending As Boolean
        ''' <summary>
        ''' Set by TryActivate after the activation page opens. It hides the activation and trial
        ''' prompts, shows the wait text instead, and blocks the trial key.
        ''' </summary>
        Private activationStarted As Boolean
        ''' <summary>
        ''' Minutes between checks, taken from the server reply. If it stays 0, minuteMark Mod 0 on
        ''' a Double is NaN, never equal to 0, so only forced or pCheck calls can start a check.
        ''' </summary>
        Private checkInterval As Integer
        ''' <summary>
        ''' Set when the player closes the overlay with Back. While set, a due check just returns
        ''' True without drawing, until a caller asks for the messages to be shown again.
        ''' </summary>
        Private dismissed As Boolean
        ''' <summary>
        ''' Set after an activation succeeds or times out. The next periodic minute mark then
        ''' returns False once instead of re-locking.
        ''' </summary>
        Private resetPending As Boolean
        ''' <summary>
        ''' Token fetched by RequestToken. It is mixed into GetTokenHash, and LoadMenuItems compares
        ''' server replies against hashes built from that result.
        ''' </summary>
        Private serverToken As String

        ''' <summary>
        ''' Written by the owning script each frame. The menus watch for its False-to-True change to
        ''' raise promptRequested.
        ''' </summary>
        Public isPlayerAlive As Boolean
        ''' <summary>
        ''' Set by TryAddBoneDraw only when the handle belongs to the player's character.
        ''' </summary>
        Public playerBonesDrawn As Boolean
        ''' <summary>
        ''' Forces the overlay to show even while the player is dead. It is cleared by any handled
        ''' key press or by a dismissed check.
        ''' </summary>
        Private promptRequested As Boolean
        ''' <summary>
        ''' The isPlayerAlive value from the previous menu call, kept so a respawn can be detected
        ''' as a change.
        ''' </summary>
        Private wasPlayerAlive As Boolean

        ''' <summary>
        ''' True while the first WMI query is outstanding. OnQueryCompleted clears it, and
        ''' WaitForQueries gives up after 5 s.
        ''' </summary>
        Private waitingDateQuery As Boolean
        ''' <summary>
        ''' True while the second WMI query is outstanding. It works the same way as
        ''' waitingDateQuery.
        ''' </summary>
        Private waitingVersionQuery As Boolean
        ''' <summary>
        ''' Filled from the second WMI query. Its culture-formatted text, filtered to the charset,
        ''' is appended to machineId before hashing.
        ''' </summary>
        Private installDate As DateTime
        Private lastMessage As String
        ''' <summary>
        ''' Appended to the SubmitKey query when not empty; otherwise the query part is omitted.
        ''' </summary>
        Private activationCode As String
        ''' <summary>
        ''' Set only by a successful download completion. WaitForDownload polls it and resets it to
        ''' False before returning.
        ''' </summary>
        Private downloadDone As Boolean
        ''' <summary>
        ''' The single result slot shared by every request. BeginDownload pre-fills it with
        ''' GetDisabledMarker(), so a request that times out leaves that text here.
        ''' </summary>
        Private downloadResult As String
        'proxy
        Private proxyHost As String
        Private proxyPort As Integer
        ''' <summary>
        ''' Copied from BeginDownload's switchOnFailure flag. A timeout flips useBackupServer only
        ''' when it is True.
        ''' </summary>
        Private allowServerSwitch As Boolean

        ''' <summary>
        ''' Wait limits in milliseconds for primary and backup requests. Both default to 5000 and
        ''' can be overridden from the INI.
        ''' </summary>
        Private primaryTimeout As Integer
        Private backupTimeout As Integer

        ''' <summary>
        ''' Gates the body of LoadDictionary and LoadConfig: the first call clears it and does the
        ''' work, and later calls return at once until it is set True again, as TryRegister does.
        ''' </summary>
        Public _needsReload As Boolean
        ''' <summary>
        ''' Sent with each check request. GetDaysText uses it as a fallback when the server supplied
        ''' no day count.
        ''' </summary>
        Public _selectedLevel As Short
        ''' <summary>
        ''' Chooses the alternate URL constants throughout the class. WaitForDownload toggles it on
        ''' a timeout and saves it to the INI, so the choice survives restarts.
        ''' </summary>
        Private useBackupServer As Boolean

        ''' <summary>
        ''' Last reply from the check request, possibly replaced by a fixed constant in
        ''' LoadMenuItems. LoadDictionary parses it by prefix.
        ''' </summary>
        Private serverResponse As String
        ''' <summary>
        ''' Menus whose selected indexes SaveAllIndexes stores. LoadMenuItems also renames items
        ''' inside them.
        ''' </summary>
        Public menuPages As List(Of ItemMenu)
        Public _modTitle As String
        Public _modVersion As String

        ''' <summary>
        ''' Keys for activate, trial, copy, manual and purchase. LoadKeys reads each from the INI,
        ''' using the field's current value as the default.
        ''' </summary>
        Private activateKey As Keys
        Private trialKey As Keys
        Private copyKey As Keys
        Private manualKey As Keys
        Private purchaseKey As Keys
        ''' <summary>
        ''' True only when the version reply equals GetVersionOk(). The purchase row and purchase
        ''' key are offered only while it holds.
        ''' </summary>
        Public _isUpdateAvailable As Boolean
        Public latestVersion As String

        ''' <summary>
        ''' Parsed from a server reply in LoadRemoteDays. A value of 1000 marks serverFull, and
        ''' other positive values feed GetDaysText.
        ''' </summary>
        Private remoteDays As Integer
        ''' <summary>
        ''' True when the trial-info reply carried a second field greater than 0. It enables the
        ''' copy-key row and action.
        ''' </summary>
        Private hasTrialTime As Boolean
        Private trialTime As Integer
        Private serverFull As Boolean

        ''' <summary>
        ''' True when the registration count reply parses above 0. It adds the manual-key row and
        ''' hides the version row.
        ''' </summary>
        Private registrationOpen As Boolean

        ''' <summary>
        ''' Timeouts and proxy defaults are set before LoadServerSettings, so INI values override
        ''' them, and the saved server choice applies before any request.
        ''' </summary>
        Public Sub New()
            menuPages = New List(Of ItemMenu)
            primaryTimeout = 5000
            backupTimeout = 5000
            proxyHost = ""
            LoadServerSettings()
            loadState = -2 'not loaded or invalid
            ' Ensures the first LoadDictionary or LoadConfig call actually contacts the server.
            _needsReload = True
        End Sub

        ''' <summary>
        ''' Entry into a native module loaded by the game. Calls throw if the module or entry point
        ''' cannot be found, which TryAddBoneDraw catches.
        ''' </summary>
        <DllImport("DismembermentASI.asi", EntryPoint:="AddBoneDraw", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Sub AddBoneDraw(ByVal handle As Integer, ByVal start As Integer, ByVal [end] As Integer)
        End Sub

        <DllImport("DismembermentASI.asi", EntryPoint:="RemoveBoneDraw", CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Sub RemoveBoneDraw(ByVal handle As Integer)
        End Sub

        ''' <summary>
        ''' Computes the machine id, then fetches a token for it from whichever server is current.
        ''' It passes no switch flag, so a timeout here does not change servers; the token is then
        ''' the marker text.
        ''' </summary>
        Private Sub RequestToken()
            ComputeMachineId(False, False)
            If Not useBackupServer Then
                BeginDownload(GetServerBase() & AnimNames.ᢣ & Scramble(machineId), Nothing, False)
            Else
                BeginDownload(GetServerBase() & AnimNames.ᢥ & Scramble(machineId), Nothing, False)
            End If
            WaitForDownload()
            serverToken = downloadResult
        End Sub

        ''' <summary>
        ''' Lowercase MD5 of the token plus a constant. LoadMenuItems sends it and then matches
        ''' replies against MD5s of it plus further constants.
        ''' </summary>
        Private Function GetTokenHash() As String
            Return THelper.GetMD5Hashs1(serverToken & AnimNames.ᢧ).ToLower
        End Function

        ''' <summary>
        ''' Appends a constant to the last server response.
        ''' </summary>
        Public Function GetStatusText() As String
            Try
                Return serverResponse & AnimNames.fd
            Catch ex As Exception
                Return serverResponse & AnimNames.ff
            End Try
        End Function

        ''' <summary>
        ''' Runs the menu in lock mode (pTestAnims), which after loading sets lockPending and
        ''' returns True whenever loadState is not 0. CBool is needed because ShowLicenseMenu
        ''' returns Object; menu indexes are saved only when the result is True.
        ''' </summary>
        Public Function TryLicenseCheck() As Boolean
            Dim result As Boolean = CBool(ShowLicenseMenu(False, True, True))
            If result Then SaveAllIndexes()
            Return result
        End Function

        ''' <summary>
        ''' Runs the menu with pPlayAnims, which forces the check branch to run again when already
        ''' active. It does not use lock mode.
        ''' </summary>
        Public Function TryLicenseCheckWithPlay() As Boolean
            Dim result As Boolean = CBool(ShowLicenseMenu(True, False, True))
            If result Then SaveAllIndexes()
            Return result
        End Function

        ''' <summary>
        ''' Formats a day count as hundredths. remoteDays wins over _selectedLevel; for example, 250
        ''' gives 2.5 followed by a suffix. It returns "" when both are 0 or below, and the decimal
        ''' separator follows the current culture.
        ''' </summary>
        Private Function GetDaysText() As String
            Dim nMaxJumps As Integer = 0
            If remoteDays > 0 Then
                nMaxJumps = remoteDays
            ElseIf _selectedLevel > 0 Then
                nMaxJumps = _selectedLevel
            End If

            If nMaxJumps > 0 Then
                Return (nMaxJumps / 100) & AnimNames.fh
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Registers a bone pair to draw for a ped through the native module. It returns False if
        ''' the native call throws, and only marks playerBonesDrawn when the ped is the player.
        ''' </summary>
        Public Function TryAddBoneDraw(pedHandle As Integer, startBone As Integer, endBone As Integer) As Boolean
            Try
                AddBoneDraw(pedHandle, startBone, endBone)
                If pedHandle = Game.Player.Character.Handle Then
                    playerBonesDrawn = True
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Native failures are ignored, so removing drawing for an unknown handle or without the
        ''' module has no effect.
        ''' </summary>
        Public Sub RemoveBoneDrawing(pedHandle As Integer)
            Try
                RemoveBoneDraw(pedHandle)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Per-frame variant of ShowLicenseMenu with the same state machine. It differs only in the
        ''' overlay rows and in the copy key, which opens a URL with the token hash instead of
        ''' calling TryRegister. It returns isActive as Object, or a Boolean from its early exits.
        ''' </summary>
        Public Function ShowMainMenu(Optional ByVal pCheck As Boolean = False, Optional bJustLockFors As Boolean = False, Optional bForceShowMessagesAgain As Boolean = False)
            Dim playerAlive As Boolean = isPlayerAlive
            ' A False-to-True change of the alive flag, that is a respawn, forces the prompt even
            ' if the player dismissed it earlier.
            If playerAlive AndAlso Not wasPlayerAlive Then
                promptRequested = True
            End If
            wasPlayerAlive = playerAlive

            ' Callers pass bForceShowMessagesAgain to undo an earlier Back dismissal.
            If dismissed AndAlso bForceShowMessagesAgain Then
                dismissed = False
            End If

            Dim x As Color

            ' Lock mode loads first, so the lockPending block and the check at 370 see a current
            ' loadState.
            If bJustLockFors Then LoadDictionary(False)

            ' While a lock is pending, the overlay is redrawn on every call until loadState
            ' becomes 0, the account page opens, or Back is pressed.
            If lockPending Then
                LoadDictionary(False)
                If loadState = 0 Then
                    lockPending = False
                    Return False
                End If

                ItemMenu.DrawRectangle(0.5, 0.5, 0.8, 0.8, Color.FromArgb(180, 0, 0, 0))
                ItemMenu.DrawText(_modTitle, 0.5, 0.3, Color.White, True, True, 0.3, 0, True)

                ' Activation from the lock screen is offered only when no key entry or activation
                ' is already in progress.
                If Not awaitingKey AndAlso Not activationStarted AndAlso THelper._iskeyPressed(activateKey) Then
                    TryActivate()
                End If

                ' X opens the account page. Only when that succeeds does the lock lift, after a
                ' one-second pause.
                If THelper._iskeyPressed(Keys.X) Then
                    If TryOpenTarget(GetAccountUrl()) Then
                        Script.Wait(1000)
                        lockPending = False
                    End If
                End If

                ItemMenu.DrawText(AnimNames.fi, 0.75, 0.15, x, False, True, 0.3, 0, True)

                If Not activationStarted Then
                    ItemMenu.DrawText(AnimNames.ᢱ & GetActivateKeyText() & AnimNames.ᣵ, 0.5, 0.485, Color.White, True, True, 0.3, 0, True)
                    ItemMenu.DrawText(AnimNames.ᣃ, 0.5, 0.52, Color.White, True, True, 0.3, 0, True)
                Else
                    If THelper.showMessage(GetPleaseWaitText(), "", False, AnimNames.ᣅ, True) Then
                    End If
                End If

                If THelper._iskeyPressed(Keys.Back) Then
                    promptRequested = False
                    lockPending = False
                End If
            End If

            ' Lock mode returns True right after arming lockPending, so the lock overlay itself
            ' appears from the next call onward.
            If bJustLockFors AndAlso loadState <> 0 Then
                lockPending = True
                SaveAllIndexes()
                Return True
            End If

            ' A dead player sees nothing unless a prompt was requested.
            If Not playerAlive AndAlso Not promptRequested Then
                Return False
            End If

            ' A no-op after the first load unless _needsReload has been set again.
            LoadDictionary(False)

            If loadState = 0 Then Return False

            Dim minuteMark As Double
            ' Minutes component (0 to 59) of the process's CPU time, not wall time. With
            ' checkInterval 5, marks 0, 5, 10 and so on qualify.
            minuteMark = Process.GetCurrentProcess().TotalProcessorTime.Minutes

            ' A check can start on an interval mark, when forced, or when the caller passes pCheck
            ' while already active.
            If minuteMark Mod checkInterval = 0 OrElse forceCheck OrElse (pCheck AndAlso isActive) Then
                ' lastCheckMinute keeps a qualifying mark from firing again on every frame of that
                ' minute; pCheck and forceCheck bypass it.
                If lastCheckMinute <> minuteMark OrElse pCheck OrElse forceCheck Then
                    forceCheck = False
                    lastCheckMinute = minuteMark

                    ' After an activation, one periodic mark is consumed by returning False.
                    If minuteMark Mod checkInterval = 0 AndAlso resetPending Then
                        resetPending = False
                        Return False
                    End If

                    If dismissed Then
                        promptRequested = False
                        Return True
                    End If

                    ' During the 50-second activation countdown, the check returns True without
                    ' restarting anything.
                    If isActivating Then Return True

                    SaveAllIndexes()

                    ' From here the overlay is forced on, and the player is interrupted unless a
                    ' key entry is already pending.
                    activationStartSeconds = 0
                    isActive = True
                    showOverlay = True

                    If Not awaitingKey Then
                        ' Collision, attachment, tasks and freeze state are reset in this order
                        ' before the animation is applied.
                        THelper.setCollision(Game.Player.Character, True, True)

                        Game.Player.Character.Detach()
                        Game.Player.Character.Task.ClearAllImmediately()
                        Game.Player.Character.FreezePosition = False
                        ' Yields one frame between clearing the character's tasks and the calls
                        ' that follow.
                        Script.Wait(0)

                        ' Native called directly by its hash on the player character.
                        GTA.Native.Function.Call(CType(13330284274827555877UL, Hash), Game.Player.Character)

                        GameplayCamera.StopShaking()
                        THelper.anim_playPedAnim(Game.Player.Character, AnimNames.ᣇ, AnimNames.ᣉ, 8, THelper.animFlags.normal, False, 1, 0, True)

                        ' Three native calls, each taking one constant and 0, with their Boolean
                        ' results discarded.
                        GTA.Native.Function.Call(Of Boolean)(CType(3423943577717663365UL, Hash), AnimNames.ᣋ, 0)
                        GTA.Native.Function.Call(Of Boolean)(CType(18303473030733143449UL, Hash), AnimNames.ᣍ, 0)
                        GTA.Native.Function.Call(Of Boolean)(CType(8306253829043839218UL, Hash), AnimNames.ᣏ, 0)

                        Script.Wait(0)

                        THelper.playSoundFromEntity(-1, AnimNames.ᣑ, Game.Player.Character, AnimNames.ᣓ)

                        THelper.ptfx_triggerOnEntity(Game.Player.Character, AnimNames.ᣕ, AnimNames.ᣗ, New Vector3(0.1, -0.1, -0.1), New Vector3(90, 0, 0), 1, 1)
                    End If
                End If
            End If

            If isActive Then
                Dim elapsed As Integer = 0
                If isActivating Then
                    ' Seconds of process CPU time since SubmitKey succeeded. For example, a start
                    ' of 120 and a current value of 171 gives 51, which passes the limit.
                    elapsed = CInt(Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds - activationStartSeconds)
                    ' Past 50 seconds the activation is abandoned: the overlay state clears and
                    ' resetPending skips the next periodic mark.
                    If elapsed > 50 Then
                        'something went wrong, restart
                        activationStartSeconds = 0
                        isActivating = False
                        isActive = False
                        resetPending = True
                    End If
                End If

                ' The overlay shows while a check is active, or while a prompt was requested by a
                ' respawn or force.
                If showOverlay OrElse promptRequested Then
                    ItemMenu.DrawRectangle(0.5, 0.5, 0.8, 0.8, Color.FromArgb(180, 0, 0, 0))
                    ItemMenu.DrawText(_modTitle, 0.5, 0.3, Color.White, True, True, 0.3, 0, True)
                    ' Unlike the lock screen, here the activate key works even while a key entry
                    ' is pending.
                    If THelper._iskeyPressed(activateKey) Then
                        TryActivate()
                    End If

                    If THelper._iskeyPressed(Keys.X) Then
                        If TryOpenTarget(GetAccountUrl()) Then
                            Script.Wait(1000)
                        End If
                    End If

                    If isActivating Then
                        ' Remaining countdown, 50 minus elapsed, so 12 seconds in shows 38.
                        ItemMenu.DrawText(AnimNames.ᣳ & (50 - elapsed), 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                    Else
                        If awaitingKey Then
                            ItemMenu.DrawText(AnimNames.ᣛ, 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                            ' F sends the entered code through SubmitKey. Each outcome clears
                            ' awaitingKey, whether the code was accepted, already used or invalid.
                            If THelper._iskeyPressed(Keys.F) Then
                                SubmitKey()
                            End If
                        Else
                            ' Reaching the normal overlay ends any pending lock screen.
                            lockPending = False

                            ItemMenu.DrawText(AnimNames.ᣝ, 0.75, 0.15, x, False, True, 0.3, 0, True)

                            If Not activationStarted Then
                                ' The full option list appears only when the server is not full
                                ' and an interval was received. Otherwise the shorter layout below
                                ' is used.
                                If Not serverFull AndAlso checkInterval > 0 Then
                                    ItemMenu.DrawText(AnimNames.ᣟ & GetDaysText() & AnimNames.ᣡ, 0.5, 0.375, Color.White, True, True, 0.3, 0, True)
                                    ItemMenu.DrawText(AnimNames.ᣣ & GetActivateKeyText() & AnimNames.ᣥ, 0.5, 0.425, Color.White, True, True, 0.3, 0, True)
                                    ItemMenu.DrawText(AnimNames.ᣧ & GetTrialKeyText() & AnimNames.ᣩ, 0.5, 0.47, Color.White, True, True, 0.3, 0, True)

                                    ItemMenu.DrawText(AnimNames.ᣫ, 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                                    ItemMenu.DrawText(AnimNames.ᣭ, 0.5, 0.525, Color.White, True, True, 0.3, 0, True)

                                    Dim xy As Short = 3

                                    If hasTrialTime Then
                                        ItemMenu.DrawText(AnimNames.ᣯ & GetCopyKeyText() & AnimNames.ᣱ & trialTime & AnimNames.fk, 0.5, 0.57, Color.White, True, True, 0.3, 0, True)
                                        xy += 1
                                    End If

                                    ' The purchase row replaces the version row when an update
                                    ' flag is set. Neither row shows when registration is open and
                                    ' no update is flagged.
                                    If _isUpdateAvailable Then
                                        ItemMenu.DrawText(AnimNames.ᤃ & GetPurchaseKeyText() & AnimNames.ᤅ, 0.5, 0.625, Color.White, True, True, 0.3, 0, True)
                                    Else
                                        If Not registrationOpen Then
                                            ItemMenu.DrawText(AnimNames.ᤇ & latestVersion, 0.5, 0.625, Color.White, True, True, 0.3, 0, True)
                                        End If
                                    End If
                                Else
                                    ItemMenu.DrawText(AnimNames.ᤉ & GetDaysText() & AnimNames.ᤋ, 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                                    If Not serverFull Then
                                        ItemMenu.DrawText(AnimNames.ᤍ & GetActivateKeyText() & AnimNames.ᤏ, 0.5, 0.55, Color.White, True, True, 0.3, 0, True)
                                        Dim xy As Short = 2

                                        ItemMenu.DrawText(AnimNames.ᤑ & GetCopyKeyText() & AnimNames.ᤓ, 0.5, 0.595, Color.White, True, True, 0.3, 0, True)
                                        xy += 1
                                        If _isUpdateAvailable Then
                                            ItemMenu.DrawText(AnimNames.ᤕ & GetPurchaseKeyText() & AnimNames.ᤗ, 0.5, 0.65, Color.White, True, True, 0.3, 0, True)
                                        Else
                                            If Not registrationOpen Then
                                                ItemMenu.DrawText(AnimNames.fm & latestVersion, 0.5, 0.65, Color.White, True, True, 0.3, 0, True)
                                            End If
                                        End If
                                    Else
                                        ItemMenu.DrawText(AnimNames.ᤛ & GetActivateKeyText() & AnimNames.ᤝ, 0.5, 0.55, Color.White, True, True, 0.3, 0, True)
                                        If Not registrationOpen Then
                                            ItemMenu.DrawText(AnimNames.fo, 0.5, 0.6, Color.White, True, True, 0.3, 0, True)
                                            ItemMenu.DrawText(AnimNames.fq, 0.5, 0.625, Color.White, True, True, 0.3, 0, True)
                                        End If
                                    End If
                                End If
                            Else
                                ItemMenu.DrawText(GetPleaseWaitText(), 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                            End If
                        End If
                    End If

                    ItemMenu.DrawText(AnimNames.fs, 0.5, 0.75, Color.White, True, True, 0.3, 0, True)

                    ' The ElseIf chain handles at most one action per frame, in this order of
                    ' priority: trial, copy, purchase, then Back.
                    If Not activationStarted AndAlso checkInterval > 0 AndAlso THelper._iskeyPressed(trialKey) Then
                        promptRequested = False
                        StartTrial()
                    ElseIf hasTrialTime AndAlso THelper._iskeyPressed(copyKey) Then
                        promptRequested = False

                        Dim imt As String = GetTokenHash()

                        ' Opens a URL carrying the scrambled machine id, the token hash and the
                        ' mod version, then shows a message if it opened.
                        If TryOpenTarget(AnimNames.fu & Scramble(machineId) & AnimNames.fw & imt & AnimNames.fy & _modVersion) Then
                            THelper.showMessage(AnimNames.ga, _modTitle, False, AnimNames.gc, True)
                        End If
                    ElseIf _isUpdateAvailable AndAlso THelper._iskeyPressed(purchaseKey) Then
                        promptRequested = False

                        Dim dw As Boolean = False

                        ' TryOpenPurchase returns True in every case, so the follow-up message
                        ' always appears.
                        If TryOpenPurchase() Then
                            dw = True
                        End If

                        If dw Then
                            Script.Wait(1000)
                            THelper.showMessage(AnimNames.ge, _modTitle, False, AnimNames.gg, True)
                        End If
                    ElseIf THelper._iskeyPressed(Keys.Back) Then
                        ' Back dismisses the overlay. It stays visible during an activation
                        ' countdown so the countdown can still be seen.
                        dismissed = True
                        promptRequested = False
                        If Not isActivating Then
                            showOverlay = False
                        End If
                    End If
                End If
            End If

            Return isActive
        End Function

        ''' <summary>
        ''' The Try only matters if reading the shared constant throws, for example from a failing
        ''' type initializer. In that case "" is returned; the same pattern repeats in the getters
        ''' below.
        ''' </summary>
        Private Function GetPleaseWaitText() As String
            Try
                Return AnimNames.gi
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetBrowserKey() As String
            Try
                Return AnimNames.gk
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetInfoText1() As String
            Try
                Return AnimNames.gm
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetInfoText2() As String
            Try
                Return AnimNames.go
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetInfoText3() As String
            Try
                Return AnimNames.gq
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetBrowserMissingText(ByVal path As String) As String
            Try
                Return AnimNames.gr & GetBrowserKey() & AnimNames.gt & path
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetOpeningBrowserText() As String
            Try
                Return AnimNames.gv
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetOpeningDefaultText() As String
            Try
                Return AnimNames.ᥑ
            Catch ex As Exception
                Return ""
            End Try
        End Function

#Region "browsers"
        ''' <summary>
        ''' Opens sProc in the browser set in the INI, or with the shell's default handler when none
        ''' is set. It returns True once a process start was attempted without error. Any error
        ''' becomes a message box and False, so callers only need the return value.
        ''' </summary>
        Public Function TryOpenTarget(ByVal sProc As String) As Boolean
            Try
                Try
                    Dim cRun As New IniFile(GetConfigPath(), "")

                    ' An empty value selects the shell path below. A value that names a missing
                    ' file is turned into an error message instead.
                    Dim sExePath As String = cRun.ReadString(GetBrowserKey(), GetSection(), "", True)
                    If sExePath.Trim <> "" Then
                        If System.IO.File.Exists(sExePath) Then
                            GTA.UI.ShowSubtitle(GetOpeningBrowserText(), 10000)
                            ' The configured browser receives the target as its command-line
                            ' argument.
                            Diagnostics.Process.Start(sExePath, sProc)
                        Else
                            Throw New Exception(GetBrowserMissingText(sExePath))
                        End If
                    Else
                        GTA.UI.ShowSubtitle(GetOpeningDefaultText(), 10000)
                        ' Without a configured browser, Process.Start hands the target to the
                        ' shell, which opens it with the associated program.
                        Diagnostics.Process.Start(sProc)
                    End If
                Catch ex As Exception
                    GTA.UI.ShowSubtitle("")
                    ' The inner handler clears the subtitle and rethrows with a prefix, so the
                    ' outer handler shows one combined message.
                    Throw New Exception(AnimNames.ᥓ & ex.Message)
                End Try
                Return True
            Catch ex As Exception
                THelper.showMessage(ex.Message, CStr(GetErrorPrefix()), False, AnimNames.ᥕ, True)
                Return False
            End Try
        End Function
#End Region

        Private Function GetDateProperty() As String
            Try
                Return AnimNames.ᥗ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Runs on the WMI callback thread for each returned object. Which field it fills depends
        ''' on which waiting flag is set; with several objects, the last one wins.
        ''' </summary>
        Private Sub OnQueryObjectReady(ByVal sender As Object, ByVal e As ObjectReadyEventArgs)
            If waitingDateQuery Then
                ' This path stores the property's raw text, while the synchronous path in
                ' ComputeMachineId reformats it as a DateTime string. The two modes therefore do
                ' not feed the same text into the hash.
                machineId = e.NewObject(GetDateProperty()).ToString
            ElseIf waitingVersionQuery Then
                installDate = ManagementDateTimeConverter.ToDateTime(CStr(e.NewObject(AnimNames.ᥳ)))
            End If
        End Sub

        ''' <summary>
        ''' Clears both flags on completion. Callers run one query at a time, so only the flag for
        ''' the current query is actually set.
        ''' </summary>
        Private Sub OnQueryCompleted(ByVal sender As Object, ByVal e As CompletedEventArgs)
            waitingDateQuery = False
            waitingVersionQuery = False
        End Sub

        ''' <summary>
        ''' Starts an asynchronous WMI query and returns at once. Results arrive through
        ''' OnQueryObjectReady, and the end of the query through OnQueryCompleted.
        ''' </summary>
        Private Sub StartQuery(ByVal query As String)
            Dim searcher As New ManagementObjectSearcher(query)
            Dim observer As New ManagementOperationObserver()
            AddHandler observer.ObjectReady, New ObjectReadyEventHandler(AddressOf OnQueryObjectReady)
            AddHandler observer.Completed, New CompletedEventHandler(AddressOf OnQueryCompleted)
            searcher.Get(observer)
        End Sub

        ''' <summary>
        ''' Polls every 5 ms for the pending query. The 5-second limit is measured from a single
        ''' start time shared by both loops.
        ''' </summary>
        Private Sub WaitForQueries()
            ' wait for the asynchronous queries
            Dim dtStart As DateTime = Now
            While waitingDateQuery AndAlso Now.Subtract(dtStart).TotalMilliseconds < 5000
                Script.Wait(5)
            End While

            While waitingVersionQuery AndAlso Now.Subtract(dtStart).TotalMilliseconds < 5000
                Script.Wait(5)
            End While
        End Sub

        Private Function GetDateQuery() As String
            Try
                Return AnimNames.ᥛ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetInstallQuery() As String
            Try
                Return AnimNames.ᥝ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Runs the menu with every option off, and returns its result as Object.
        ''' </summary>
        Public Function GetStatusValue()
            Return ShowLicenseMenu(False, False, False)
        End Function

        ''' <summary>
        ''' Same procedure as ComputeMachineId, kept under a separate name.
        ''' </summary>
        Private Sub ComputeMachineIdLegacy(Optional ByVal pDebug As Boolean = False, Optional ByVal bSynchronous As Boolean = False)
            Try
                machineId = ""
                filesListed = False

                If Not bSynchronous Then
                    waitingDateQuery = True
                    StartQuery(GetDateQuery())
                    WaitForQueries()

                    waitingVersionQuery = True
                    StartQuery(GetInstallQuery())
                    WaitForQueries()
                Else
                    Dim dateSearcher As New ManagementObjectSearcher(GetDateQuery())
                    For Each item As ManagementObject In dateSearcher.Get()
                        machineId = CStr(ManagementDateTimeConverter.ToDateTime(CStr(item(GetDateProperty()))))
                    Next

                    Dim installSearcher As New ManagementObjectSearcher(GetInstallQuery())
                    For Each item As ManagementObject In installSearcher.Get()
                        installDate = ManagementDateTimeConverter.ToDateTime(CStr(item(AnimNames.ᥡ)))
                    Next
                End If

                ' The install date's text depends on the current culture, so the filtered
                ' characters can differ between machines with different regional settings.
                Dim dateText As String = CStr(installDate)
                If pDebug Then
                    THelper.logMsg(CStr(installDate + New TimeSpan(100, 0, 0, 0)), True, True, True, "", 0)
                    THelper.logMsg(dateText, True, True, True, "", 0)
                    THelper.logMsg(CStr(installDate + New TimeSpan(1000, 0, 0, 0)), True, True, True, "", 0)
                End If

                Dim filtered As String = ""
                Dim charset As String = GetCharset()

                For Each c As Char In dateText
                    If charset.Contains(CStr(c)) Then filtered &= CStr(c)
                Next

                If pDebug Then
                    THelper.logMsg(THelper.GetMD5Hashs1(machineId & AnimNames.ᥣ) & AnimNames.ᥥ, True, True, True, "", 0)
                    THelper.logMsg(machineId, True, True, True, "", 0)
                    THelper.logMsg(THelper.GetMD5Hashs1(machineId & AnimNames.ᥧ) & AnimNames.ᥩ, True, True, True, "", 0)
                End If

                machineId &= filtered
                machineId = THelper.GetMD5Hashs1(machineId)

                If pDebug Then
                    THelper.logMsg(machineId, True, True, True, "", 0)
                    THelper.logMsg(THelper.GetMD5Hashs1(machineId), True, True, True, "", 0)
                    THelper.logMsg(AnimNames.ᥫ, True, True, True, "", 0)
                End If

                ' Yields the script briefly after the id work. Any exception leaves machineId as
                ' "", and callers treat that as a cue to retry synchronously.
                GTA.Script.Wait(10)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Per-frame license overlay and check scheduler. Lock mode (pTestAnims) arms lockPending
        ''' and returns True; otherwise, on qualifying minute marks, it interrupts the player and
        ''' shows the license options until the player acts or dismisses. It returns isActive as
        ''' Object, or a Boolean from its early exits.
        ''' </summary>
        Public Function ShowLicenseMenu(Optional ByVal pPlayAnims As Boolean = False, Optional ByVal pTestAnims As Boolean = False, Optional ByVal pRetryPlayAnims As Boolean = False)
            Dim playerAlive As Boolean = isPlayerAlive
            ' A respawn, seen as the alive flag going from False to True, forces the prompt even
            ' after an earlier dismissal.
            If playerAlive AndAlso Not wasPlayerAlive Then
                promptRequested = True
            End If
            wasPlayerAlive = playerAlive

            ' pRetryPlayAnims undoes a Back dismissal, so a due check draws the overlay again.
            If dismissed AndAlso pRetryPlayAnims Then
                dismissed = False
            End If

            Dim x As Color

            ' Lock mode loads first, so loadState is current when it is tested below.
            If pTestAnims Then LoadDictionary(False)

            ' While a lock is pending, this overlay is drawn on every call. It ends when loadState
            ' becomes 0, the account page opens, or Back is pressed.
            If lockPending Then
                LoadDictionary(False)
                ' A loadState of 0 ends the lock and all checks; this and the later test both
                ' return False in that case.
                If loadState = 0 Then
                    lockPending = False
                    Return False
                End If

                ItemMenu.DrawRectangle(0.5, 0.5, 0.8, 0.8, Color.FromArgb(180, 0, 0, 0))
                ItemMenu.DrawText(_modTitle, 0.5, 0.3, Color.White, True, True, 0.3, 0, True)

                ' Activation is offered only when no key entry or activation is already under way.
                If Not awaitingKey AndAlso Not activationStarted AndAlso THelper._iskeyPressed(activateKey) Then
                    TryActivate()
                End If

                If THelper._iskeyPressed(Keys.X) Then
                    ' The lock lifts only after the account page actually opened, followed by a
                    ' one-second pause.
                    If TryOpenTarget(GetAccountUrl()) Then
                        Script.Wait(1000)
                        lockPending = False
                    End If
                End If

                ItemMenu.DrawText(AnimNames.ᥭ, 0.75, 0.15, x, False, True, 0.3, 0, True)

                If Not activationStarted Then
                    ItemMenu.DrawText(AnimNames.gy & GetActivateKeyText() & AnimNames.ᥱ, 0.5, 0.485, Color.White, True, True, 0.3, 0, True)
                    ItemMenu.DrawText(AnimNames.ᙵᙂ, 0.5, 0.52, Color.White, True, True, 0.3, 0, True)
                Else
                    ' Once activation has started, a wait message replaces the activation prompt.
                    If THelper.showMessage(GetPleaseWaitText(), "", False, AnimNames.ᙃᙂ, True) Then
                    End If
                End If

                If THelper._iskeyPressed(Keys.Back) Then
                    promptRequested = False
                    lockPending = False
                End If
            End If

            ' In lock mode, a loaded state that is not 0 arms lockPending, saves menu indexes and
            ' returns True right away; the overlay appears from the next call.
            If pTestAnims AndAlso loadState <> 0 Then
                lockPending = True
                SaveAllIndexes()
                Return True
            End If

            ' When the player is dead and no prompt is requested, nothing is drawn and the result
            ' is False.
            If Not playerAlive AndAlso Not promptRequested Then
                Return False
            End If

            ' Loads server state on the first call only; later calls are no-ops until _needsReload
            ' is set.
            LoadDictionary(False)

            If loadState = 0 Then Return False

            Dim minuteMark As Double
            ' Minutes component of the process's CPU time, from 0 to 59. For example, with
            ' checkInterval 10, marks 0, 10, 20 and so on qualify, and only once each because of
            ' lastCheckMinute.
            minuteMark = Process.GetCurrentProcess().TotalProcessorTime.Minutes

            ' A check starts on an interval mark, when forced, or when pPlayAnims is passed while
            ' already active.
            If minuteMark Mod checkInterval = 0 OrElse forceCheck OrElse (pPlayAnims AndAlso isActive) Then
                ' The inner test stops a qualifying mark from repeating the check on every frame
                ' within that minute.
                If lastCheckMinute <> minuteMark OrElse pPlayAnims OrElse forceCheck Then
                    forceCheck = False
                    lastCheckMinute = minuteMark

                    ' After an activation success or timeout, resetPending makes one periodic mark
                    ' return False and then clears itself.
                    If minuteMark Mod checkInterval = 0 AndAlso resetPending Then
                        resetPending = False
                        Return False
                    End If

                    ' A dismissed overlay is not redrawn: the check reports True and clears any
                    ' pending prompt.
                    If dismissed Then
                        promptRequested = False
                        Return True
                    End If

                    ' During the activation countdown, the check is not restarted.
                    If isActivating Then Return True

                    ' Menu indexes are saved before the player is interrupted.
                    SaveAllIndexes()

                    activationStartSeconds = 0
                    isActive = True
                    showOverlay = True

                    ' The player is interrupted only when no key entry is pending, so waiting for
                    ' F does not re-run this sequence.
                    If Not awaitingKey Then
                        THelper.setCollision(Game.Player.Character, True, True)

                        Game.Player.Character.Detach()
                        ' Tasks are cleared immediately and the character is unfrozen before the
                        ' one-frame yield and the calls that follow.
                        Game.Player.Character.Task.ClearAllImmediately()
                        Game.Player.Character.FreezePosition = False
                        Script.Wait(0)

                        ' Native invoked by its hash on the player character.
                        GTA.Native.Function.Call(CType(13330284274827555877UL, Hash), Game.Player.Character)

                        GameplayCamera.StopShaking()
                        THelper.anim_playPedAnim(Game.Player.Character, AnimNames.ᙅᙂ, AnimNames.ᙇᙂ, 8, THelper.animFlags.normal, False, 1, 0, True)

                        ' Three native calls, each passed a constant and 0, with their Boolean
                        ' results ignored.
                        GTA.Native.Function.Call(Of Boolean)(CType(3423943577717663365UL, Hash), AnimNames.ᙉᙂ, 0)
                        GTA.Native.Function.Call(Of Boolean)(CType(18303473030733143449UL, Hash), AnimNames.ᙋᙂ, 0)
                        GTA.Native.Function.Call(Of Boolean)(CType(8306253829043839218UL, Hash), AnimNames.ᙍᙂ, 0)

                        Script.Wait(0)

                        ' A sound and a particle effect are then attached to the player character.
                        THelper.playSoundFromEntity(-1, AnimNames.ᙏᙂ, Game.Player.Character, AnimNames.ᙑᙂ)

                        THelper.ptfx_triggerOnEntity(Game.Player.Character, AnimNames.ᙓᙂ, AnimNames.ᙕᙂ, New Vector3(0.1, -0.1, -0.1), New Vector3(90, 0, 0), 1, 1)
                    End If
                End If
            End If

            If isActive Then
                Dim elapsed As Integer = 0
                If isActivating Then
                    ' CPU seconds since SubmitKey succeeded. Because this is process CPU time, it
                    ' can run ahead of or behind the wall clock.
                    elapsed = CInt(Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds - activationStartSeconds)
                    ' After more than 50 seconds, for example at 51, the activation is dropped,
                    ' isActive is cleared, and the next periodic mark is skipped.
                    If elapsed > 50 Then
                        'something went wrong, restart
                        activationStartSeconds = 0
                        isActivating = False
                        isActive = False
                        resetPending = True
                    End If
                End If

                ' The overlay draws while the check is active and either the overlay flag or a
                ' pending prompt is set.
                If showOverlay OrElse promptRequested Then
                    ItemMenu.DrawRectangle(0.5, 0.5, 0.8, 0.8, Color.FromArgb(180, 0, 0, 0))
                    ItemMenu.DrawText(_modTitle, 0.5, 0.3, Color.White, True, True, 0.3, 0, True)
                    If THelper._iskeyPressed(activateKey) Then
                        TryActivate()
                    End If

                    If THelper._iskeyPressed(Keys.X) Then
                        If TryOpenTarget(GetAccountUrl()) Then
                            Script.Wait(1000)
                        End If
                    End If

                    ' The countdown shows 50 minus elapsed, so 20 seconds in shows 30.
                    If isActivating Then
                        ItemMenu.DrawText(AnimNames.ᙗᙂ & (50 - elapsed), 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                    Else
                        If awaitingKey Then
                            ItemMenu.DrawText(AnimNames.ᙳᙂ, 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                            ' F submits the code. SubmitKey clears awaitingKey on every outcome,
                            ' so this prompt disappears after one attempt.
                            If THelper._iskeyPressed(Keys.F) Then
                                SubmitKey()
                            End If
                        Else
                            ' Reaching the normal option list releases any pending lock.
                            lockPending = False

                            ItemMenu.DrawText(AnimNames.ᙛᙂ, 0.75, 0.15, x, False, True, 0.3, 0, True)

                            If Not activationStarted Then
                                ' The full list needs a server that is not full and an interval
                                ' greater than 0; the alternative layouts follow in the Else.
                                If Not serverFull AndAlso checkInterval > 0 Then
                                    ItemMenu.DrawText(AnimNames.ᙝᙂ & GetDaysText() & AnimNames.ᙟᙂ, 0.5, 0.375, Color.White, True, True, 0.3, 0, True)
                                    ItemMenu.DrawText(AnimNames.ᙡᙂ & GetActivateKeyText() & AnimNames.ᙣᙂ, 0.5, 0.425, Color.White, True, True, 0.3, 0, True)
                                    ItemMenu.DrawText(AnimNames.ᙥᙂ & GetTrialKeyText() & AnimNames.ᙧᙂ, 0.5, 0.47, Color.White, True, True, 0.3, 0, True)

                                    ItemMenu.DrawText(AnimNames.ᙩᙂ, 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                                    ItemMenu.DrawText(AnimNames.ᙫᙂ, 0.5, 0.525, Color.White, True, True, 0.3, 0, True)

                                    Dim xy As Short = 3

                                    If hasTrialTime Then
                                        ItemMenu.DrawText(AnimNames.ha & GetCopyKeyText() & AnimNames.ᙯᙂ & trialTime & AnimNames.ᙱᙂ, 0.5, 0.57, Color.White, True, True, 0.3, 0, True)
                                        xy += 1
                                    End If

                                    ' The purchase row shows when an update is flagged. Otherwise
                                    ' the version row shows, but only while registration is
                                    ' closed.
                                    If _isUpdateAvailable Then
                                        ItemMenu.DrawText(AnimNames.hb & GetPurchaseKeyText() & AnimNames.ᝃᙂ, 0.5, 0.625, Color.White, True, True, 0.3, 0, True)
                                    Else
                                        If Not registrationOpen Then
                                            ItemMenu.DrawText(AnimNames.ᝅᙂ & latestVersion, 0.5, 0.625, Color.White, True, True, 0.3, 0, True)
                                        End If
                                    End If
                                Else
                                    ' Short layout: this row shows the day count, then rows for
                                    ' the copy, manual and purchase keys stack downward by xy
                                    ' steps.
                                    ItemMenu.DrawText(AnimNames.ᝇᙂ & GetDaysText() & AnimNames.ᝉᙂ, 0.5, 0.45, Color.White, True, True, 0.3, 0, True)
                                    If Not serverFull Then
                                        ItemMenu.DrawText(AnimNames.ᝋᙂ & GetActivateKeyText() & AnimNames.ᝍᙂ, 0.5, 0.55, Color.White, True, True, 0.3, 0, True)
                                        ' xy counts the rows placed so far and sets later
                                        ' positions 0.045 apart. For example, with a trial and
                                        ' open registration, the manual row sits at 0.55+2*0.045 =
                                        ' 0.64 and the purchase row at 0.6+3*0.045 = 0.735.
                                        Dim xy As Short = 1

                                        If hasTrialTime Then
                                            ItemMenu.DrawText(AnimNames.ᝏᙂ & GetCopyKeyText() & AnimNames.ᝑᙂ & trialTime & AnimNames.hg, 0.5, 0.595, Color.White, True, True, 0.3, 0, True)
                                            xy += 1
                                        End If

                                        If registrationOpen Then
                                            ItemMenu.DrawText(AnimNames.hi & GetManualKeyText() & AnimNames.hj, 0.5, 0.55 + xy * 0.045, Color.White, True, True, 0.3, 0, True)
                                            xy += 1
                                        End If

                                        If _isUpdateAvailable Then
                                            ItemMenu.DrawText(AnimNames.hl & GetPurchaseKeyText() & AnimNames.hn, 0.5, 0.6 + xy * 0.045, Color.White, True, True, 0.3, 0, True)
                                        Else
                                            If Not registrationOpen Then
                                                ItemMenu.DrawText(AnimNames.hp & latestVersion, 0.5, 0.6 + xy * 0.045, Color.White, True, True, 0.3, 0, True)
                                            End If
                                        End If
                                    Else
                                        ' Server-full layout: only the activate prompt appears,
                                        ' plus two fixed rows while registration is closed.
                                        ItemMenu.DrawText(AnimNames.hq & GetActivateKeyText() & AnimNames.ᝡᙂ, 0.5, 0.55, Color.White, True, True, 0.3, 0, True)
                                        If Not registrationOpen Then
                                            ItemMenu.DrawText(AnimNames.ᝣᙂ, 0.5, 0.6, Color.White, True, True, 0.3, 0, True)
                                            ItemMenu.DrawText(AnimNames.ᝥᙂ, 0.5, 0.625, Color.White, True, True, 0.3, 0, True)
                                        End If
                                    End If
                                End If
                            Else
                                ItemMenu.DrawText(GetPleaseWaitText(), 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                            End If
                        End If
                    End If

                    ItemMenu.DrawText(AnimNames.ᝧᙂ, 0.5, 0.75, Color.White, True, True, 0.3, 0, True)

                    ' At most one action is taken per frame, in this priority: trial, copy
                    ' (registration), manual URL, purchase, then Back.
                    If Not activationStarted AndAlso checkInterval > 0 AndAlso THelper._iskeyPressed(trialKey) Then
                        promptRequested = False
                        StartTrial()
                    ElseIf hasTrialTime AndAlso THelper._iskeyPressed(copyKey) Then
                        promptRequested = False

                        Dim registered As Boolean = False

                        ' The copy key here starts the registration round-trip; a confirmation
                        ' follows only when TryRegister returns True.
                        If TryRegister() Then
                            registered = True
                        End If

                        If registered Then
                            Script.Wait(1000)
                            THelper.showMessage(AnimNames.ᝩᙂ, _modTitle, False, AnimNames.ᝫᙂ, True)
                        End If
                    ElseIf registrationOpen AndAlso THelper._iskeyPressed(manualKey) Then
                        promptRequested = False

                        Dim imt As String = GetTokenHash()

                        ' The manual path opens a URL built from the scrambled id, the token hash
                        ' and the version. It needs registrationOpen and the manual key.
                        If TryOpenTarget(AnimNames.hr & Scramble(machineId) & AnimNames.ᝯᙂ & imt & AnimNames.ht & _modVersion) Then
                            THelper.showMessage(AnimNames.hu, _modTitle, False, AnimNames.ឃᙂ, True)
                        End If
                    ElseIf _isUpdateAvailable AndAlso THelper._iskeyPressed(purchaseKey) Then
                        promptRequested = False

                        Dim dw As Boolean = False

                        ' TryOpenPurchase always returns True, so the message after the wait is
                        ' always shown.
                        If TryOpenPurchase() Then
                            dw = True
                        End If

                        If dw Then
                            Script.Wait(1000)
                            THelper.showMessage(AnimNames.ចᙂ, _modTitle, False, AnimNames.ជᙂ, True)
                        End If
                    ElseIf THelper._iskeyPressed(Keys.Back) Then
                        ' Back hides the overlay unless an activation countdown is running, and
                        ' dismissed keeps later checks silent.
                        dismissed = True
                        promptRequested = False
                        If Not isActivating Then
                            showOverlay = False
                        End If
                    End If
                End If
            End If

            Return isActive
        End Function

        Private Function GetActivationUrl() As String
            Try
                Return GetServerBase() & AnimNames.ញᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetActivationText() As String
            Try
                Return AnimNames.ឋᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetActivatingText()
            Try
                Return AnimNames.ឍᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetHeaderName()
            Try
                Return AnimNames.តᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetHeaderValue()
            Try
                Return AnimNames.ទᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Page name appended to the activation URL, with separate constants for the primary and
        ''' backup servers.
        ''' </summary>
        Private Function GetActivationPage()
            Try
                If Not useBackupServer Then
                    Return AnimNames.នᙂ
                Else
                    Return AnimNames.ផᙂ
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetTitleSuffix()
            Try
                Return _modTitle & AnimNames.ភᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Builds the machine id by taking a value from the first WMI query and the install date
        ''' from the second, appending the install date's text filtered to the charset characters,
        ''' and storing the MD5 of the whole. The asynchronous mode waits up to 5 s per query; the
        ''' synchronous mode enumerates results directly.
        ''' </summary>
        Private Sub ComputeMachineId(Optional ByVal pDebug As Boolean = False, Optional ByVal bSynchronous As Boolean = False)
            Try
                ' Starting from "" means that any exception below leaves an empty id, which
                ' callers test to retry synchronously or to show the no-id message.
                machineId = ""
                filesListed = False

                If Not bSynchronous Then
                    ' Each flag is set before its query starts, so WaitForQueries can wait for
                    ' that single query.
                    waitingDateQuery = True
                    StartQuery(GetDateQuery())
                    WaitForQueries()

                    waitingVersionQuery = True
                    StartQuery(GetInstallQuery())
                    WaitForQueries()
                Else
                    Dim dateSearcher As New ManagementObjectSearcher(GetDateQuery())
                    For Each item As ManagementObject In dateSearcher.Get()
                        ' Each returned object overwrites the value, so with several results the
                        ' last one wins.
                        machineId = CStr(ManagementDateTimeConverter.ToDateTime(CStr(item(GetDateProperty()))))
                    Next

                    Dim installSearcher As New ManagementObjectSearcher(GetInstallQuery())
                    For Each item As ManagementObject In installSearcher.Get()
                        installDate = ManagementDateTimeConverter.ToDateTime(CStr(item(AnimNames.ឳᙂ)))
                    Next
                End If

                Dim dateText As String = CStr(installDate)
                If pDebug Then
                    THelper.logMsg(CStr(installDate + New TimeSpan(100, 0, 0, 0)), True, True, True, "", 0)
                    THelper.logMsg(dateText, True, True, True, "", 0)
                    THelper.logMsg(CStr(installDate + New TimeSpan(1000, 0, 0, 0)), True, True, True, "", 0)
                End If

                Dim filtered As String = ""
                Dim charset As String = GetCharset()

                ' Only characters present in the charset string survive. With a digits-only
                ' charset, for example, every separator in the date text would be dropped.
                For Each c As Char In dateText
                    If charset.Contains(CStr(c)) Then filtered &= CStr(c)
                Next

                If pDebug Then
                    THelper.logMsg(THelper.GetMD5Hashs1(machineId & AnimNames.លᙂ) & AnimNames.ឝᙂ, True, True, True, "", 0)
                    THelper.logMsg(machineId, True, True, True, "", 0)
                    THelper.logMsg(THelper.GetMD5Hashs1(machineId & AnimNames.សᙂ) & AnimNames.ឡᙂ, True, True, True, "", 0)
                End If

                ' The id text and the filtered date are concatenated, and the hash of that
                ' combination replaces machineId.
                machineId &= filtered
                machineId = THelper.GetMD5Hashs1(machineId)

                If pDebug Then
                    THelper.logMsg(machineId, True, True, True, "", 0)
                    THelper.logMsg(THelper.GetMD5Hashs1(machineId), True, True, True, "", 0)
                    THelper.logMsg(AnimNames.ឣᙂ, True, True, True, "", 0)
                End If

                ' Short yield after the id work, so other scripts run before the caller continues.
                GTA.Script.Wait(10)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Requests a trial from the activation URL. When the reply starts with the expected
        ''' constant, it opens the trial page and sets awaitingKey, so the overlay then asks for F
        ''' and SubmitKey.
        ''' </summary>
        Private Sub StartTrial()
            GTA.UI.ShowSubtitle(CStr(GetActivatingText()))
            Dim response As String
            Dim headers As System.Net.WebHeaderCollection
            Dim dict As New IniFile(GetConfigPath(), "")
            ' The reset flag in the INI is cleared before the request is made.
            dict.WriteBool(GetResetKey(), GetSection(), False)
            headers = New System.Net.WebHeaderCollection()
            ' Adds a header by calling a method named by a constant on the collection through late
            ' binding, passing the header name and value.
            CallByName(headers, AnimNames.ឥᙂ, CallType.Method, GetHeaderName(), GetHeaderValue())
            ' This request may switch servers, so a timeout here moves later requests to the other
            ' server.
            BeginDownload(CStr(GetActivationUrl() + GetActivationPage()), headers, True)
            WaitForDownload()
            response = downloadResult
            Try
                If response.StartsWith(AnimNames.ឧᙂ) Then
                    ' awaitingKey is set only when the trial page actually opened.
                    If TryOpenTarget(CStr(GetTrialUrl())) Then
                        Script.Wait(1000)
                        awaitingKey = True
                    End If
                Else
                    Throw New Exception()
                End If
            Catch ex As Exception
                ' The bare exception thrown above carries the framework's default message, so it
                ' normally lands in the second branch, with the generic trial-failed text.
                If ex.Message.StartsWith(CStr(GetErrorPrefix())) Then
                    THelper.showMessage(CStr(GetErrorText() & ex.Message), _modTitle, False, AnimNames.ឩᙂ, True)
                Else
                    THelper.showMessage(CStr(GetTrialFailedText()), _modTitle, False, AnimNames.ឫᙂ, True)
                End If
            End Try
        End Sub

        Private Function GetTrialUrl()
            Try
                Return AnimNames.ឭᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetErrorPrefix()
            Try
                Return AnimNames.ឯᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetErrorText()
            Try
                Return AnimNames.ឱᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetTrialFailedText()
            Try
                Return AnimNames.hx
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetKeyUsedText()
            Try
                Return AnimNames.hz
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetKeyInvalidText()
            Try
                Return AnimNames.ib
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Sends the activation code to the activation URL, using the page constant for the current
        ''' server, without switching servers on timeout. All three outcomes clear awaitingKey. Only
        ''' the first reply prefix starts the 50-second countdown in the menu.
        ''' </summary>
        Private Sub SubmitKey()
            Dim response As String, query As String
            Dim headers As New System.Net.WebHeaderCollection()
            CallByName(headers, AnimNames.id, CallType.Method, GetHeaderName(), GetHeaderValue())
            query = ""
            ' Without a code, the query part is left empty and the page is requested bare.
            If activationCode <> "" Then query = AnimNames.ig & activationCode
            If Not useBackupServer Then
                BeginDownload(GetActivationUrl() & AnimNames.ii & query, headers, False)
            Else
                BeginDownload(GetActivationUrl() & AnimNames.ik & query, headers, False)
            End If
            WaitForDownload()
            response = downloadResult
            If response.StartsWith(AnimNames.im) Then
                awaitingKey = False
                ' The countdown start is taken from process CPU time, the same clock the menu uses
                ' for elapsed.
                activationStartSeconds = CInt(Process.GetCurrentProcess().TotalProcessorTime.TotalSeconds)
                isActivating = True
                ' Skips the next periodic check after this activation.
                resetPending = True
            ElseIf response.StartsWith(AnimNames.ip) Then
                THelper.showMessage(CStr(GetKeyUsedText()), _modTitle, False, AnimNames.ir, True)
                awaitingKey = False
            Else
                THelper.showMessage(CStr(GetKeyInvalidText()), _modTitle, False, AnimNames.iu, True)
                awaitingKey = False
            End If
        End Sub

        Private Function GetCharset() As String
            Try
                Return AnimNames.ៗᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetDisabledMarker() As String
            Try
                Return GetDisabledText()
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetProxyHostKey() As String
            Try
                Return AnimNames.ix
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetProxyPortKey() As String
            Try
                Return AnimNames.iz
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Starts one asynchronous GET whose result lands in the shared downloadResult. Only one
        ''' request may be in flight, because each call overwrites the slot and the done flag. The
        ''' slot is pre-filled with the disabled marker, so a timeout returns that text.
        ''' </summary>
        Private Sub BeginDownload(ByVal url As String, ByVal headers As System.Net.WebHeaderCollection, ByVal switchOnFailure As Boolean)
            downloadResult = GetDisabledMarker()
            downloadDone = False
            allowServerSwitch = switchOnFailure
            Dim client As New System.Net.WebClient()
            ' A proxy is applied only when both the host and the port are set.
            If proxyHost <> "" AndAlso proxyPort <> 0 Then
                client.Proxy = New System.Net.WebProxy(proxyHost, proxyPort)
            End If
            AddHandler client.DownloadStringCompleted, New System.Net.DownloadStringCompletedEventHandler(AddressOf OnDownloadCompleted)
            client.Headers = headers
            client.DownloadStringAsync(New Uri(url))
        End Sub

        ''' <summary>
        ''' Stores the reply only on success. A failed or cancelled request leaves downloadDone
        ''' False, so WaitForDownload waits out the full timeout, exactly as it would for a slow
        ''' server.
        ''' </summary>
        Private Sub OnDownloadCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadStringCompletedEventArgs)
            If Not e.Cancelled AndAlso e.Error Is Nothing Then
                Dim result As String = e.Result
                downloadDone = True
                downloadResult = result
            End If
        End Sub

        Private Function GetBackupServerKey() As String
            Try
                Return AnimNames.jb
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Persists the current server choice, so LoadServerSettings restores it at the next start.
        ''' </summary>
        Private Sub SaveServerChoice()
            Dim dict As New IniFile(GetConfigPath(), "")
            dict.WriteBool(GetBackupServerKey(), GetSection(), useBackupServer)
        End Sub

        ''' <summary>
        ''' Blocks the script in 5 ms steps until a reply arrives or the current server's timeout
        ''' passes. For example, with a 5000 ms primary timeout and no reply, it returns after about
        ''' 5 s with the marker text, and, when switching was allowed, with the other server
        ''' selected and saved.
        ''' </summary>
        Private Function WaitForDownload() As String
            Dim startTime As DateTime = Now
            While Not downloadDone AndAlso ((Not useBackupServer AndAlso Now.Subtract(startTime).TotalMilliseconds < primaryTimeout) OrElse (useBackupServer AndAlso Now.Subtract(startTime).TotalMilliseconds < backupTimeout))
                Script.Wait(5)
            End While

            If Not downloadDone AndAlso allowServerSwitch Then
                useBackupServer = Not useBackupServer
                SaveServerChoice()
            End If

            ' Reset here so the next request starts its wait from a clean flag.
            downloadDone = False
            Return downloadResult
        End Function

        Private Function GetSavedKeyName()
            Try
                Return AnimNames.jd
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetInstallIdKey()
            Try
                Return AnimNames.jf
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetTitleKey()
            Try
                Return AnimNames.jh
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetConnectingText() As String
            Try
                If Not useBackupServer Then
                    Return _modTitle & AnimNames.jj
                Else
                    Return _modTitle & AnimNames.jl
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' The primary base is assembled from three constants; the backup base is a single
        ''' constant.
        ''' </summary>
        Private Function GetServerBase() As String
            Try
                Dim baseText As String = AnimNames.jn
                baseText = AnimNames.jp & baseText & AnimNames.jr

                If Not useBackupServer Then
                    Return baseText
                Else
                    Return AnimNames.jt
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetCheckUrl() As String
            Try
                If Not useBackupServer Then
                    Return GetServerBase() & AnimNames.jv
                Else
                    Return GetServerBase() & AnimNames.ᠵᙂ
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Older form of LoadDictionary. It runs once per _needsReload, contacts the server through
        ''' LoadMenuItems, parses serverResponse into loadState and checkInterval, and then
        ''' refreshes trial and version info. Unlike LoadDictionary, it does not clear or fetch
        ''' registrationOpen.
        ''' </summary>
        Public Sub LoadConfig(Optional ByVal bCheckOnly As Boolean = False)
            Try
                If _needsReload Then
                    _needsReload = False
                    hasTrialTime = False
                    _isUpdateAvailable = False
                    serverFull = False
                    LoadKeys()
                    LoadMenuItems(bCheckOnly)
                    ' In check-only mode, only the server exchange runs and parsing is skipped.
                    If bCheckOnly Then
                        Return
                    End If

                    Dim tmt As String = serverResponse
                    ' xRock holds 0 unless the first prefix matches, when it becomes -1. Not 0 is
                    ' nonzero and Not -1 is 0, so the refresh at the end runs only when the first
                    ' branch was not taken.
                    Dim xRock As Bone = 0

                    If tmt.StartsWith(AnimNames.jy) Then
                        loadState = 0.0
                        xRock = -1

                        If tmt.Contains(AnimNames.ka) Then
                            ' A reply split on ";" into exactly 3 fields has its third field saved
                            ' to the INI, along with the first-run flag and a fresh install value.
                            Dim aData As String() = tmt.Split(CChar(";"))
                            If aData.Count = 3 Then
                                Dim dict As New IniFile(GetConfigPath(), "")
                                dict.WriteValue(CStr(GetSavedKeyName()), GetSection(), aData(2))
                                dict.WriteBool(GetFirstRunKey(), GetSection(), True)

                                Dim mtName As String = CStr(GetInstallIdKey())
                                Dim mtDict As String = GetSection()
                                ' The install value concatenates a random number with the current
                                ' millisecond plus year, the month, the minute and the hour, with
                                ' no separators.
                                Dim bb As String() = {CStr(THelper.TRandom().Next()), CStr(Now.Millisecond + Now.Year), CStr(Now.Month), CStr(Now.Minute), CStr(Now.Hour)}
                                dict.WriteValue(mtName, mtDict, String.Concat(bb))

                                If dict.ReadString(CStr(GetTitleKey()), GetSection(), "", True) = "" Then
                                    dict.WriteValue(CStr(GetTitleKey()), GetSection(), _modTitle)
                                End If
                            End If
                        End If
                    Else
                        If tmt.StartsWith(AnimNames.kc) Then
                            loadState = -1
                            If tmt.Contains(AnimNames.ke) Then
                                Dim aData As String() = tmt.Split(CChar(";"))
                                If aData.Count > 1 Then
                                    ' CInt throws on non-numeric text, and the outer Catch then
                                    ' logs and shows the error. A value of -1 sets loadState to 0,
                                    ' which ends all checks.
                                    checkInterval = CInt(aData(1))
                                    If checkInterval = -1 Then loadState = 0
                                End If
                            End If
                        Else
                            If tmt.StartsWith(AnimNames.kg) Then
                                loadState = -1
                                Dim aData As String() = tmt.Split(CChar(";"))
                                If aData.Count > 1 Then
                                    checkInterval = CInt(aData(1))
                                    If checkInterval = -1 Then loadState = 0
                                End If
                                THelper.showMessage(AnimNames.ki, _modTitle, False, AnimNames.kj, True)
                            Else
                                ' Any other reply leaves the state invalid, and the raw reply is
                                ' both logged and shown.
                                loadState = -2 'not loaded or invalid
                                THelper.logMsg(_modTitle & AnimNames.kl & tmt, True, True, False, "", 0)
                                THelper.showMessage(AnimNames.kn & tmt, _modTitle, False, AnimNames.kp, True)
                            End If
                        End If
                    End If

                    If Not xRock Then
                        RefreshTrialState()

                        If Not serverFull Then
                            BeginDownload(GetTrialInfoUrl(), Nothing, False)
                            WaitForDownload()

                            ' A reply starting with the OK prefix and constant is split on ";",
                            ' and its second field is the trial time. hasTrialTime is True only
                            ' when that field parses above 0.
                            If downloadResult.StartsWith(CStr(GetOkPrefix() & AnimNames.kr)) Then
                                Dim cQt As String = "", cHr As String = ""
                                SplitResponse(downloadResult, cQt, cHr)
                                Try
                                    hasTrialTime = (CDbl(cHr) > 0)
                                Catch
                                End Try
                                ' Outside the Try, so a non-numeric second field throws and
                                ' reaches the outer Catch.
                                trialTime = CInt(cHr)
                            ElseIf downloadResult.StartsWith(CStr(GetErrorCode() & AnimNames.ᠳᙂ)) Then
                                Dim cQt As String = "", cHr As String = ""
                                SplitResponse(downloadResult, cQt, cHr)
                                THelper.showMessage(cHr, _modTitle, False, AnimNames.ku, True)
                            End If
                            UpdateLatestVersion()
                        End If
                    End If
                End If
            Catch ex As Exception
                THelper.logMsg(_modTitle & AnimNames.kw & ex.Message, True, True, False, "", 0)
                THelper.showMessage(AnimNames.kx & ex.Message, _modTitle, False, AnimNames.ᠡᙂ, True)
            End Try
        End Sub

        ''' <summary>
        ''' Computes the id and sends one check request with the scrambled id, level and version,
        ''' allowing a server switch. It returns True when the reply starts with the expected
        ''' prefix, or when the id matches a fixed constant, in which case no request is made.
        ''' </summary>
        Public Function RunServerCheck(Optional ByVal bCheckOnly As Boolean = False) As Boolean
            GTA.UI.ShowSubtitle(GetConnectingText(), 15000)
            GTA.Script.Wait(10)
            ComputeMachineId(bCheckOnly, False)

            ' An id equal to this constant skips the server and stores a fixed reply as the
            ' response.
            If machineId.Trim = AnimNames.ᠣᙂ Then
                downloadResult = AnimNames.ᠥᙂ
                serverResponse = downloadResult

                GTA.UI.ShowSubtitle(AnimNames.ᠧᙂ, 1500)

                Return True
            End If

            ' An asynchronous id attempt that produced nothing is retried with the blocking WMI
            ' path.
            If machineId.Trim = "" Then
                ComputeMachineId(bCheckOnly, True)
            End If

            BeginDownload(GetCheckUrl() & Scramble(machineId) & AnimNames.ᠩᙂ & _selectedLevel & AnimNames.ᠫᙂ & _modVersion, Nothing, True)

            WaitForDownload()

            serverResponse = downloadResult
            If serverResponse.StartsWith(AnimNames.ᠭᙂ) Then
                GTA.UI.ShowSubtitle(AnimNames.ᠯᙂ, 1500)
                Return True
            End If
            GTA.UI.ShowSubtitle(AnimNames.ᠱᙂ, 1500)
            Return False
        End Function

        Private Function GetNotReadyText()
            Try
                Return AnimNames.ᡵᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRegisterPage()
            Try
                If Not useBackupServer Then
                    Return AnimNames.ᡃᙂ
                Else
                    Return AnimNames.ᡅᙂ
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetOkPrefix()
            Try
                Return AnimNames.ᡇᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetErrorCode()
            Try
                Return AnimNames.ᡉᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRegisterParam()
            Try
                Return AnimNames.ᡋᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRegisteringText()
            Try
                Return AnimNames.ᡍᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRegisterUrl()
            Try
                Return AnimNames.ᡏᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Loads license state once per _needsReload. It calls LoadMenuItems for the server check,
        ''' parses serverResponse into loadState and checkInterval, and, unless the first prefix
        ''' matched, refreshes days, trial time, registration status and latest version. Errors
        ''' anywhere are logged and shown, leaving whatever state was set so far.
        ''' </summary>
        Public Sub LoadDictionary(Optional ByVal pLoadDict As Boolean = False)
            Try
                If _needsReload Then
                    _needsReload = False
                    hasTrialTime = False
                    _isUpdateAvailable = False
                    serverFull = False
                    ' Cleared with the other flags so that a failed or skipped count request
                    ' leaves registration closed.
                    registrationOpen = False
                    LoadKeys()
                    LoadMenuItems(pLoadDict)
                    ' With pLoadDict, only the server exchange runs; parsing and the follow-up
                    ' requests are skipped.
                    If pLoadDict Then
                        Return
                    End If

                    Dim tmt As String = serverResponse
                    ' Set to -1 only in the first branch. Not 0 evaluates as True and Not -1 as
                    ' False, so the follow-up requests run only when that branch was not taken.
                    Dim xRock As Bone = 0

                    ' First branch: ends checks (loadState 0). When the reply also contains a
                    ' constant and splits on ";" into exactly 3 fields, the third field is stored
                    ' in the INI.
                    If tmt.StartsWith(AnimNames.ᡑᙂ) Then
                        loadState = 0.0
                        xRock = -1

                        If tmt.Contains(AnimNames.ᡓᙂ) Then
                            Dim aData As String() = tmt.Split(CChar(";"))
                            If aData.Count = 3 Then
                                Dim dict As New IniFile(GetConfigPath(), "")
                                dict.WriteValue(CStr(GetSavedKeyName()), GetSection(), aData(2))
                                ' The first-run flag is set True here, and TryActivate sets it
                                ' False.
                                dict.WriteBool(GetFirstRunKey(), GetSection(), True)

                                Dim mtName As String = CStr(GetInstallIdKey())
                                Dim mtDict As String = GetSection()
                                Dim bb As String() = {CStr(THelper.TRandom().Next()), CStr(Now.Millisecond + Now.Year), CStr(Now.Month), CStr(Now.Minute), CStr(Now.Hour)}
                                dict.WriteValue(mtName, mtDict, String.Concat(bb))

                                ' The title key is written only if the INI has no value for it
                                ' yet, so an existing entry is kept.
                                If dict.ReadString(CStr(GetTitleKey()), GetSection(), "", True) = "" Then
                                    dict.WriteValue(CStr(GetTitleKey()), GetSection(), _modTitle)
                                End If
                            End If
                        End If
                    Else
                        ' Second branch: sets loadState to -1. Only when the reply contains a
                        ' further constant is the interval read from its second field.
                        If tmt.StartsWith(AnimNames.ᡕᙂ) Then
                            loadState = -1
                            If tmt.Contains(AnimNames.ᡗᙂ) Then
                                Dim aData As String() = tmt.Split(CChar(";"))
                                If aData.Count > 1 Then
                                    ' CInt throws on non-numeric text, and the outer Catch logs
                                    ' it. An interval of -1 sets loadState to 0 and ends all
                                    ' checks.
                                    checkInterval = CInt(aData(1))
                                    If checkInterval = -1 Then loadState = 0
                                End If
                            End If
                        Else
                            ' Third branch: like the second, but it always reads the interval when
                            ' a second field exists, and it shows a message.
                            If tmt.StartsWith(AnimNames.ᡳᙂ) Then
                                loadState = -1
                                Dim aData As String() = tmt.Split(CChar(";"))
                                If aData.Count > 1 Then
                                    checkInterval = CInt(aData(1))
                                    If checkInterval = -1 Then loadState = 0
                                End If
                                THelper.showMessage(AnimNames.ᡛᙂ, _modTitle, False, AnimNames.ᡝᙂ, True)
                            Else
                                ' An unrecognized reply leaves the state invalid, and the raw
                                ' reply is logged and shown.
                                loadState = -2 'not loaded or invalid
                                THelper.logMsg(_modTitle & AnimNames.ᡟᙂ & tmt, True, True, False, "", 0)
                                THelper.showMessage(AnimNames.ᡡᙂ & tmt, _modTitle, False, AnimNames.ᡣᙂ, True)
                            End If
                        End If
                    End If

                    If Not xRock Then
                        ' Fetches the day count first. A value of 1000 marks the server as full
                        ' and skips the remaining requests.
                        RefreshTrialState()

                        If Not serverFull Then
                            BeginDownload(GetTrialInfoUrl(), Nothing, False)
                            WaitForDownload()

                            ' A reply with the OK prefix carries the trial time in its second
                            ' field, split on ";".
                            If downloadResult.StartsWith(CStr(GetOkPrefix() & AnimNames.ᡥᙂ)) Then
                                Dim cQt As String = "", cHr As String = ""
                                SplitResponse(downloadResult, cQt, cHr)
                                Try
                                    hasTrialTime = (CDbl(cHr) > 0)
                                Catch
                                End Try
                                ' Outside the Try, so a non-numeric trial time throws and aborts
                                ' the rest of this load through the outer Catch.
                                trialTime = CInt(cHr)
                            ElseIf downloadResult.StartsWith(CStr(GetErrorCode() & AnimNames.ᡧᙂ)) Then
                                Dim cQt As String = "", cHr As String = ""
                                SplitResponse(downloadResult, cQt, cHr)
                                THelper.showMessage(cHr, _modTitle, False, AnimNames.ᡩᙂ, True)
                            End If

                            If Not useBackupServer Then
                                BeginDownload(GetServerBase() & AnimNames.ᡫᙂ & _modVersion, Nothing, False)
                            Else
                                BeginDownload(GetServerBase() & AnimNames.ᡭᙂ & _modVersion, Nothing, False)
                            End If

                            ' The reply is expected to be an integer count. If it does not parse,
                            ' registrationOpen stays False from the reset above.
                            WaitForDownload()

                            Try
                                registrationOpen = Integer.Parse(downloadResult) > 0
                            Catch
                            End Try
                            UpdateLatestVersion()
                        End If
                    End If
                End If
            Catch ex As Exception
                THelper.logMsg(_modTitle & AnimNames.ᡯᙂ & ex.Message, True, True, False, "", 0)
                THelper.showMessage(AnimNames.ᡱᙂ & ex.Message, _modTitle, False, AnimNames.ᢵᙂ, True)
            End Try
        End Sub

        ''' <summary>
        ''' Forces a reload of license state, then asks the server to register this machine; it is
        ''' allowed only while loadState is below 0. On an OK reply it opens a registration page
        ''' carrying the escaped second field and returns True. Every other outcome shows a message
        ''' and returns False.
        ''' </summary>
        Public Function TryRegister() As Boolean
            ComputeMachineId(False, False)

            ' Setting _needsReload makes LoadDictionary actually contact the server again, instead
            ' of returning at once.
            _needsReload = True

            LoadDictionary(False)

            ' loadState takes only -2, -1 or 0, so this refuses registration exactly when it is 0.
            If loadState > -1 Then
                THelper.showMessage(CStr(GetNotReadyText()), _modTitle, False, AnimNames.ᢃᙂ, True)
                Return False
            Else
                GTA.UI.ShowSubtitle(CStr(GetRegisteringText()), 10000)

                ' This request may switch servers, so a timeout also changes the server used next.
                BeginDownload(CStr(GetServerBase() & GetRegisterPage() & Scramble(machineId)), Nothing, True)

                WaitForDownload()

                If downloadResult.StartsWith(CStr(GetOkPrefix() & AnimNames.la)) Then
                    Dim cQt As String = "", cHr As String = ""
                    SplitResponse(downloadResult, cQt, cHr)
                    ' The second field is escaped before being appended as a parameter value. The
                    ' result of opening the page is not checked.
                    TryOpenTarget(CStr(GetRegisterUrl() & Scramble(machineId) & AnimNames.ᢇᙂ & GetRegisterParam() & AnimNames.ᢉᙂ & Uri.EscapeDataString(cHr)))
                    Return True
                ElseIf downloadResult.StartsWith(CStr(GetErrorCode() & AnimNames.ᢋᙂ)) Then
                    Dim cQt As String = "", cHr As String = ""
                    SplitResponse(downloadResult, cQt, cHr)
                    THelper.showMessage(cHr, _modTitle, False, AnimNames.ᢍᙂ, True)
                Else
                    THelper.showMessage(downloadResult, _modTitle, False, AnimNames.ᢏᙂ, True)
                End If

                Return False
            End If
        End Function

        ''' <summary>
        ''' Asks every menu to store its current selection, in list order.
        ''' </summary>
        Private Sub SaveAllIndexes()
            For Each pMenu As ItemMenu In menuPages
                pMenu.SaveIndex()
            Next
        End Sub

        Private Function GetConfigPath() As String
            Try
                Return AnimNames.ᢑᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetActivatedKey() As String
            Try
                Return AnimNames.ᢓᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetWelcomeKey() As String
            Try
                Return AnimNames.ᢕᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Performs the server check and returns True when the reply is recognized. Certain machine
        ''' ids (one only while Ctrl is held) skip the server entirely. Otherwise a token is fetched
        ''' and its hash is sent, and the reply is compared with MD5 hashes of that hash plus each
        ''' of six constants. On a True result, named items in every menu page are renamed.
        ''' </summary>
        Public Function LoadMenuItems(Optional ByVal pUpperAnims As Boolean = False) As Boolean
            GTA.UI.ShowSubtitle(GetConnectingText(), 15000)

            GTA.Script.Wait(10)
            ComputeMachineId(pUpperAnims, False)

            ' The Ctrl test is a live key read, so the third id qualifies only while the key is
            ' held during this call.
            If machineId.Trim = AnimNames.ᢗᙂ OrElse machineId.Trim = AnimNames.ᢳᙂ OrElse
                (machineId.Trim = AnimNames.ᢛᙂ AndAlso THelper._iskeyPressed(Keys.ControlKey)) Then

                downloadResult = AnimNames.ᢝᙂ
                serverResponse = downloadResult
                GTA.UI.ShowSubtitle(AnimNames.ᢟᙂ, 1500)
                Try
                    For Each pMenu As ItemMenu In menuPages
                        For Each pPage As ItemMenu.MenuPage In pMenu.Pages
                            ' Each page is searched for an item by one constant, and the item
                            ' found under a second constant is renamed. A Nothing result from that
                            ' second lookup throws, which the empty Catch absorbs.
                            If pPage.findItem(AnimNames.ᢡᙂ) IsNot Nothing Then pPage.findItem(AnimNames.ᢣᙂ).name = AnimNames.ᢥᙂ
                            If pPage.findItem(AnimNames.ᢧᙂ) IsNot Nothing Then pPage.findItem(AnimNames.lb).name = AnimNames.ld
                        Next
                    Next
                Catch ex As Exception
                End Try
                Return True
            Else
                ' Falls back to the blocking WMI path when the asynchronous one yielded no id.
                If machineId.Trim = "" Then
                    ComputeMachineId(pUpperAnims, True)
                End If

                RequestToken()
                Dim tmp As String = GetTokenHash()

                ' The check request carries the scrambled id, level, version and token hash, and
                ' it may switch servers on timeout.
                BeginDownload(GetCheckUrl() & Scramble(machineId) & AnimNames.lf & _selectedLevel & AnimNames.lg & _modVersion & AnimNames.ᢱᙂ & tmp, Nothing, True)

                WaitForDownload()

                serverResponse = downloadResult

                Dim tmt As String = ""

                ' serverResponse still equals downloadResult here, so mixing the two names in this
                ' chain compares the same text. Only the first four matches set tmt, and only
                ' those make this function return True.
                If serverResponse = THelper.GetMD5Hashs1(tmp & AnimNames.ᣵᙂ).ToLower Then
                    tmt = AnimNames.ᣃᙂ
                    serverResponse = AnimNames.ᣅᙂ
                ElseIf downloadResult = THelper.GetMD5Hashs1(tmp & AnimNames.ᣇᙂ).ToLower Then
                    tmt = AnimNames.ᣉᙂ
                    serverResponse = AnimNames.ᣋᙂ
                ElseIf downloadResult = THelper.GetMD5Hashs1(tmp & AnimNames.ᣍᙂ).ToLower Then
                    tmt = AnimNames.ᣏᙂ
                    serverResponse = AnimNames.ᣑᙂ
                ElseIf downloadResult = THelper.GetMD5Hashs1(tmp & AnimNames.ᣓᙂ).ToLower Then
                    tmt = AnimNames.ᣕᙂ
                    serverResponse = AnimNames.ᣗᙂ
                ElseIf downloadResult = THelper.GetMD5Hashs1(tmp & AnimNames.ᣳᙂ).ToLower Then
                    serverResponse = AnimNames.ᣛᙂ
                ElseIf downloadResult = THelper.GetMD5Hashs1(tmp & AnimNames.ᣝᙂ).ToLower Then
                    serverResponse = AnimNames.ᣟᙂ
                Else
                    ' An unmatched reply, including the marker text left by a timeout, is replaced
                    ' with a fixed response for LoadDictionary to parse.
                    serverResponse = AnimNames.ᣡᙂ
                End If

                If tmt <> "" Then
                    GTA.UI.ShowSubtitle(AnimNames.ᣣᙂ & tmt & AnimNames.ᣥᙂ, 1500)
                    Try
                        For Each pMenu As ItemMenu In menuPages
                            For Each pPage As ItemMenu.MenuPage In pMenu.Pages
                                If pPage.findItem(AnimNames.ᣧᙂ) IsNot Nothing Then pPage.findItem(AnimNames.ᣩᙂ).name = AnimNames.ᣫᙂ
                                If pPage.findItem(AnimNames.ᣭᙂ) IsNot Nothing Then pPage.findItem(AnimNames.ᣯᙂ).name = AnimNames.ᣱᙂ
                            Next
                        Next
                    Catch ex As Exception
                    End Try
                    Return True
                Else
                    GTA.UI.ShowSubtitle(AnimNames.li, 1500)
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' Runs after an activation attempt or on first start. When the INI shows that TryActivate
        ''' ran for this title, it clears that mark, reloads state, and either shows a message or
        ''' plays a camera and animation sequence followed by up to 10 s of saved-key display.
        ''' Otherwise it shows a one-time welcome overlay that blocks until Back.
        ''' </summary>
        Public Sub RunTrialFlow()
            Dim x As Color
            Dim file As New IniFile(GetConfigPath(), "")

            ' TryActivate writes the title under this key. Clearing it first means the sequence
            ' runs at most once per activation.
            If file.ReadString(GetActivatedKey(), GetSection(), "", True) = _modTitle Then
                file.WriteValue(GetActivatedKey(), GetSection(), "")

                LoadDictionary(False)
                ' The sequence continues only when the reload ended checks (loadState 0); every
                ' other state shows a message and exits.
                If loadState <> 0 Then
                    THelper.showMessage(AnimNames.ᤃᙂ, _modTitle, False, AnimNames.ᤅᙂ, True)
                    Exit Sub
                End If

                Dim StartT As DateTime = Now
                Dim canWait As Boolean = True
                GTA.Native.Function.Call(CType(7856627101237848957UL, Hash), 0.0, 1.0)
                GameplayCamera.RelativeHeading = 180
                THelper.anim_requestDict(AnimNames.ᤇᙂ, True, False)
                ' Retries starting the animation for up to one second, stopping as soon as the
                ' character is seen playing it.
                While Now.Subtract(StartT).TotalMilliseconds < 1000
                    If canWait Then
                        If Not THelper.anim_isPlayingPedAnim(Game.Player.Character, AnimNames.ᤉᙂ, AnimNames.ᤋᙂ, 1) Then
                            THelper.anim_playPedAnim(Game.Player.Character, AnimNames.ᤍᙂ, AnimNames.ᤏᙂ, 8, THelper.animFlags.normal, False, 1, 0, True)
                        Else
                            canWait = False
                            Exit While
                        End If
                    End If
                    Script.Wait(5)
                End While

                THelper.playSoundFromEntity(-1, AnimNames.ᤑᙂ, Game.Player.Character, "")
                Script.Wait(1700)

                StartT = Now
                ' The overlay stays until Back or 10 seconds, whichever comes first, re-reading
                ' the saved key from the INI on every pass.
                While Not THelper._iskeyPressed(Keys.Back) AndAlso Now.Subtract(StartT).TotalSeconds < 10
                    ItemMenu.DrawRectangle(0.5, 0.5, 0.8, 0.8, Color.FromArgb(100, 0, 0, 0))
                    ItemMenu.DrawText(_modTitle, 0.5, 0.3, Color.White, True, True, 0.3, 0, True)
                    ItemMenu.DrawText(AnimNames.ᤓᙂ, 0.75, 0.15, x, False, True, 0.3, 0, True)

                    ItemMenu.DrawText(AnimNames.ᤕᙂ & file.ReadString(CStr(GetSavedKeyName()), GetSection(), AnimNames.ᤗᙂ, True) & AnimNames.lk, 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                    If canWait Then
                        If Not THelper.anim_isPlayingPedAnim(Game.Player.Character, AnimNames.ᤛᙂ, AnimNames.ᤝᙂ, 1) Then
                            THelper.anim_playPedAnim(Game.Player.Character, AnimNames.lm, AnimNames.lo, 8, THelper.animFlags.normal, False, 1, 0, True)
                        Else
                            canWait = False
                        End If
                    End If
                    Script.Wait(5)
                End While
            Else
                ' The welcome flag defaults to True, so on a first start the overlay shows once
                ' and the flag is then written False.
                If file.ReadBool(GetWelcomeKey(), GetSection(), True, True) Then
                    file.WriteBool(GetWelcomeKey(), GetSection(), False)

                    ' Blocks the script until Back is pressed, drawing every 5 ms.
                    Do While Not THelper._iskeyPressed(Keys.Back)
                        ItemMenu.DrawRectangle(0.5, 0.5, 0.8, 0.8, Color.FromArgb(180, 0, 0, 0))
                        ItemMenu.DrawText(_modTitle, 0.5, 0.3, Color.White, True, True, 0.3, 0, True)
                        If THelper._iskeyPressed(activateKey) Then
                            TryActivate()
                        End If
                        If THelper._iskeyPressed(Keys.X) Then
                            If TryOpenTarget(GetAccountUrl()) Then
                                Script.Wait(1000)
                                lockPending = False
                            End If
                        End If
                        ItemMenu.DrawText(AnimNames.lq, 0.75, 0.15, x, False, True, 0.3, 0, True)
                        If Not activationStarted Then
                            ItemMenu.DrawText(AnimNames.ls, 0.5, 0.485, Color.White, True, True, 0.3, 0, True)
                            ItemMenu.DrawText(AnimNames.lu & GetActivateKeyText() & AnimNames.lw, 0.5, 0.505, Color.White, True, True, 0.3, 0, True)
                            ItemMenu.DrawText(AnimNames.ly, 0.5, 0.75, Color.White, True, True, 0.3, 0, True)
                        Else
                            ItemMenu.DrawText(GetPleaseWaitText(), 0.5, 0.5, Color.White, True, True, 0.3, 0, True)
                        End If

                        If THelper._iskeyPressed(Keys.Back) Then
                            lockPending = False
                        End If
                        Script.Wait(5)
                    Loop
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads all five action keys from the INI. Each one falls back to its own current value,
        ''' so a missing entry keeps the previous binding.
        ''' </summary>
        Private Sub LoadKeys()
            Dim file As New IniFile(GetConfigPath(), "")

            activateKey = file.ReadKeys(AnimNames.ma, GetSection(), activateKey, True)
            trialKey = file.ReadKeys(AnimNames.mc, GetSection(), trialKey, True)
            copyKey = file.ReadKeys(AnimNames.me, GetSection(), copyKey, True)
            manualKey = file.ReadKeys(AnimNames.mg, GetSection(), manualKey, True)
            purchaseKey = file.ReadKeys(AnimNames.mi, GetSection(), purchaseKey, True)
        End Sub

        ''' <summary>
        ''' Uppercases the key's enum name and removes a constant from it when the name starts with
        ''' a given prefix, unless it equals another constant. The four functions that follow apply
        ''' the same rule to their own keys.
        ''' </summary>
        Private Function GetActivateKeyText() As String
            Dim str1 As String = (activateKey.ToString).ToUpper
            If str1 = AnimNames.mk OrElse Not str1.StartsWith(AnimNames.mm) Then
                'Do nothing
            Else
                str1 = str1.Replace(AnimNames.mo, "")
            End If

            Return str1
        End Function

        Private Function GetTrialKeyText() As String
            Dim str1 As String = (trialKey.ToString).ToUpper
            If str1 = AnimNames.mp OrElse Not str1.StartsWith(AnimNames.mr) Then
                'Do nothing
            Else
                str1 = str1.Replace(AnimNames.mt, "")
            End If

            Return str1
        End Function

        Private Function GetCopyKeyText() As String
            Dim str1 As String = (copyKey.ToString).ToUpper
            If str1 = AnimNames.ᥑᙂ OrElse Not str1.StartsWith(AnimNames.ᥓᙂ) Then
                'Do nothing
            Else
                str1 = str1.Replace(AnimNames.ᥕᙂ, "")
            End If

            Return str1
        End Function

        Private Function GetManualKeyText() As String
            Dim str1 As String = (manualKey.ToString).ToUpper
            If str1 = AnimNames.ᥗᙂ OrElse Not str1.StartsWith(AnimNames.ᥳᙂ) Then
                'Do nothing
            Else
                str1 = str1.Replace(AnimNames.ᥛᙂ, "")
            End If

            Return str1
        End Function

        Private Function GetPurchaseKeyText() As String
            Dim str1 As String = (purchaseKey.ToString).ToUpper
            If str1 = AnimNames.ᥝᙂ OrElse Not str1.StartsWith(AnimNames.ᥟᙂ) Then
                'Do nothing
            Else
                str1 = str1.Replace(AnimNames.ᥡᙂ, "")
            End If

            Return str1
        End Function

        Private Function GetHelpUrl() As String
            Try
                Return AnimNames.ᥣᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Account page address, with one constant per server.
        ''' </summary>
        Private Function GetAccountUrl() As String
            Try
                If useBackupServer Then
                    Return AnimNames.ᥥᙂ
                Else
                    Return AnimNames.ᥧᙂ
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetActivateUrlBase() As String
            Try
                If useBackupServer Then
                    Return AnimNames.ᥩᙂ
                Else
                    Return AnimNames.ᥫᙂ
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Activation page plus the scrambled machine id. Because Scramble adds random characters,
        ''' this address differs on every call.
        ''' </summary>
        Private Function GetActivateTarget() As String
            Return GetActivateUrlBase() & Scramble(machineId)
        End Function

        Private Function GetFirstRunKey() As String
            Try
                Return AnimNames.ᥭᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetNoIdText() As String
            Try
                Return AnimNames.mw
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetNoIdTitle() As String
            Try
                Return AnimNames.ᥱᙂ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetNoIdButton() As String
            Try
                Return AnimNames.ᙵᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetDisabledText() As String
            Try
                Return AnimNames.ᙃᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetDisabledUrl() As String
            Try
                Return GetServerBase() & AnimNames.ᙅᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Requests the disabled URL, allowing a server switch, and returns False with a message
        ''' when the reply contains the marker. A timeout leaves downloadResult as the marker text
        ''' itself, so an unreachable server also returns False.
        ''' </summary>
        Public Function VerifyLicense() As Boolean
            BeginDownload(GetDisabledUrl(), Nothing, True)
            WaitForDownload()
            If downloadResult.Contains(GetDisabledMarker()) Then
                GTA.UI.ShowSubtitle("", 100)
                THelper.showMessage(GetDisabledText(), _modTitle, False, AnimNames.ᙇᙃ, True)
                Return False
            Else
                GTA.UI.ShowSubtitle("", 100)
                Return True
            End If
        End Function

        ''' <summary>
        ''' Opens the activation page for this machine. On success it marks activation as started
        ''' and records in the INI that activation ran, which RunTrialFlow checks on its next run.
        ''' When no id can be computed even synchronously, it offers the help page instead and
        ''' returns False.
        ''' </summary>
        Public Function TryActivate() As Boolean
            ComputeMachineId(False, False)

            If machineId.Trim = "" Then ComputeMachineId(False, True)

            If machineId.Trim = "" Then
                ' The help page opens only when the message box returns True, that is when its
                ' button is used.
                If THelper.showMessage(GetNoIdText(), GetNoIdTitle(), True, GetNoIdButton(), True) Then
                    If TryOpenTarget(GetHelpUrl()) Then
                        Script.Wait(1000)
                    End If
                End If
                Return False
            Else
                If TryOpenTarget(GetActivateTarget()) Then
                    activationStarted = True
                    Script.Wait(1000)

                    Dim dict As New IniFile(GetConfigPath(), "")
                    ' The title saved here is what RunTrialFlow compares against, and the
                    ' first-run flag is cleared beside it.
                    dict.WriteValue(GetActivatedKey(), GetSection(), _modTitle)
                    dict.WriteBool(GetFirstRunKey(), GetSection(), False)

                    Return True
                Else
                    Return False
                End If
            End If
        End Function

        Private Function GetSalt() As String
            Try
                Return AnimNames.ᙉᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Splits text on ";" into first and second when it contains the marker constant and yields
        ''' more than one field; extra fields are dropped. For example, "A;B;C" gives "A" and "B".
        ''' In every other case both outputs receive the whole text.
        ''' </summary>
        Private Sub SplitResponse(ByVal text As String, ByRef first As String, ByRef second As String)
            If text.Contains(AnimNames.ᙋᙃ) Then
                Dim aData As String() = text.Split(CChar(";"))
                If aData.Count > 1 Then
                    first = aData(0)
                    second = aData(1)
                Else
                    first = text
                    second = text
                End If
            Else
                first = text
                second = text
            End If
        End Sub

        Private Function GetSection() As String
            Try
                Return AnimNames.ᙍᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRecoveryBase() As String
            Try
                If Not useBackupServer Then
                    Return GetServerBase() & AnimNames.ᙏᙃ
                Else
                    Return GetServerBase() & AnimNames.ᙑᙃ
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRecoveryTarget() As String
            Try
                Return AnimNames.ᙓᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRecoveryText() As String
            Try
                Return AnimNames.ᙕᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetLegacyFile() As String
            Try
                Return AnimNames.ᙗᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetLegacyText() As String
            Try
                Return AnimNames.ᙳᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRecoveryPrompt() As String
            Try
                Return AnimNames.ᙛᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetRecoverySuffix() As String
            Try
                Return AnimNames.ᙝᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Trial-info address on the current server's base.
        ''' </summary>
        Private Function GetTrialInfoUrl() As String
            Try
                Return GetServerBase() & AnimNames.ᙟᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetResetKey() As String
            Try
                Return AnimNames.ᙡᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Version check address. The backup and primary servers use different constants, followed
        ''' by the mod version.
        ''' </summary>
        Private Function GetVersionUrl() As String
            Try
                If useBackupServer Then
                    Return GetServerBase() & AnimNames.ᙣᙃ & _modVersion
                Else
                    Return GetServerBase() & AnimNames.ᙥᙃ & _modVersion
                End If
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetVersionOk() As String
            Try
                Return AnimNames.ᙧᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetVersionText() As String
            Try
                Return AnimNames.ᙩᙃ
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Reads an integer day count from the server without switching servers. A reply that does
        ''' not parse, including the marker text after a timeout, leaves remoteDays at its previous
        ''' value.
        ''' </summary>
        Public Sub LoadRemoteDays()
            BeginDownload(GetServerBase() & AnimNames.ᙫᙃ & _modVersion, Nothing, False)
            WaitForDownload()
            Try
                remoteDays = Integer.Parse(downloadResult)
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' serverFull holds only when the fetched count is exactly 1000. Because a failed parse
        ''' keeps the old count, the previous verdict can carry over.
        ''' </summary>
        Public Sub RefreshTrialState()
            serverFull = False
            LoadRemoteDays()
            serverFull = (remoteDays = 1000)
        End Sub

        ''' <summary>
        ''' latestVersion is always overwritten with the reply, even the marker text after a
        ''' timeout. Only an exact match with GetVersionOk() sets the update flag.
        ''' </summary>
        Public Sub UpdateLatestVersion()
            _isUpdateAvailable = False

            BeginDownload(GetVersionUrl(), Nothing, False)
            WaitForDownload()

            If downloadResult = GetVersionOk() Then
                _isUpdateAvailable = True
                latestVersion = downloadResult
            Else
                latestVersion = downloadResult
            End If
        End Sub

        Private Function GetPurchaseUrl()
            Try
                Return AnimNames.my
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Opens the purchase page with the scrambled id. It returns True even when opening failed,
        ''' because TryOpenTarget's result is ignored.
        ''' </summary>
        Public Function TryOpenPurchase() As Boolean
            ComputeMachineId(False, False)
            TryOpenTarget(CStr(GetPurchaseUrl() & Scramble(machineId)))

            Return True
        End Function

        ''' <summary>
        ''' Three-step exchange with the recovery endpoints. It sends the scrambled id, then the MD5
        ''' of the returned second field plus a salt, then opens a page and polls the id again. Each
        ''' reply is split with SplitResponse, and a mismatch at any step shows that step's message.
        ''' </summary>
        Private Sub RecoverKey()
            Dim tt As String
            Dim venDiction As New IniFile(GetConfigPath(), "")
            ' The reset flag is cleared first and written True only when the final step matches.
            venDiction.WriteBool(GetResetKey(), GetSection(), False)

            ComputeMachineId(False, False)

            Dim ii As String
            BeginDownload(GetRecoveryBase() & AnimNames.ᙯᙃ & Scramble(machineId) & AnimNames.ᙱᙃ & _modVersion, Nothing, True)

            WaitForDownload()
            tt = ""
            ii = ""

            SplitResponse(downloadResult, tt, ii)

            If tt.StartsWith(AnimNames.mz) Then
                ' The second request sends a scrambled hash of the first reply's second field
                ' combined with the salt, and never switches servers.
                BeginDownload(GetRecoveryBase() & AnimNames.ᝃᙃ & Scramble(THelper.GetMD5Hashs1(ii & GetSalt())), Nothing, False)
                WaitForDownload()

                SplitResponse(downloadResult, tt, ii)

                If tt.Contains(AnimNames.ᝅᙃ) Then
                    If TryOpenTarget(GetRecoveryTarget()) Then
                        THelper.showMessage(GetRecoveryPrompt(), _modTitle, False, AnimNames.ᝇᙃ, True)

                        BeginDownload(GetRecoveryBase() & AnimNames.ᝉᙃ & Scramble(machineId) & AnimNames.ᝋᙃ & _modVersion, Nothing, False)

                        ' Pauses half a second after starting the last request before waiting for
                        ' it.
                        Script.Wait(500)
                        WaitForDownload()

                        SplitResponse(downloadResult, tt, ii)
                        If tt.StartsWith(AnimNames.ᝍᙃ) Then
                            venDiction.WriteBool(GetResetKey(), GetSection(), True)
                            ' On final success, this loop shows the message every 200 ms and never
                            ' exits, so the calling script stays here.
                            While True
                                THelper.showMessage(ii & GetRecoverySuffix(), _modTitle, False, AnimNames.ᝏᙃ, True)
                                Script.Wait(200)
                            End While
                        Else
                            THelper.showMessage(ii, _modTitle, False, AnimNames.ᝑᙃ, True)
                        End If
                    End If
                Else
                    THelper.showMessage(ii, _modTitle, False, AnimNames.ne, True)
                End If
            Else
                THelper.showMessage(ii, _modTitle, False, AnimNames.ng, True)
            End If
        End Sub

        ''' <summary>
        ''' Interleaves one random charset character before each input character, doubling the
        ''' length. For example, "ab" becomes "?a?b", each ? picked at random, so the same id yields
        ''' a different string on each call.
        ''' </summary>
        Private Function Scramble(ByVal text As String) As String
            Dim icry As String = ""
            For i As Short = 0 To text.Length - 1
                icry = icry & GetCharset()(THelper.TRandom().Next(0, GetCharset().Length)) & text.Chars(i)
            Next
            Return icry
        End Function

        ''' <summary>
        ''' Loads timeouts, proxy settings and the saved server choice from the INI, each falling
        ''' back to the field's current value when absent.
        ''' </summary>
        Private Sub LoadServerSettings()
            Dim file As New IniFile(GetConfigPath(), "")

            primaryTimeout = file.ReadInt(GetPrimaryTimeoutKey(), GetSection(), primaryTimeout, True)
            backupTimeout = file.ReadInt(GetBackupTimeoutKey(), GetSection(), backupTimeout, True)
            proxyHost = file.ReadString(GetProxyHostKey(), GetSection(), proxyHost, True)
            proxyPort = file.ReadInt(GetProxyPortKey(), GetSection(), proxyPort, True)
            useBackupServer = file.ReadBool(GetBackupServerKey(), GetSection(), useBackupServer, True)
        End Sub

        Private Function GetPrimaryTimeoutKey() As String
            Try
                Return AnimNames.nl
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Private Function GetBackupTimeoutKey() As String
            Try
                Return AnimNames.nn
            Catch ex As Exception
                Return ""
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Named playback states with explicit numeric values.
    ''' </summary>
    Public Enum PlaybackState
        Stopped = 0
        Paused = 1
        Running = 2
        Init = 3
    End Enum

    ''' <summary>
    ''' Parameterless signature used by the MedClose event.
    ''' </summary>
    Private Delegate Sub MediaClosedHandler()

End Class
