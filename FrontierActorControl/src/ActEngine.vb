' Loads a character container from a byte array, cuts it into image, sound, animation and phrase
' parts with their directories, and serves them for rendering, sound and timed playback.
' LoadFromBytes must run before anything else: it calls Clear, checks the header offsets, slices
' each part, parses the directories and then derives the name, description and version data.
' Playback runs from PlayAction or PlayIdle through BeginAutoAction, which turns an action's step
' program into a flat ActEvent list; a Windows Forms timer then walks that list in AutoTick, and
' ContinueAfterActionFinished picks a pending action or idle when it ends. Drawing resolves an
' image's byte span and decodes it as a BMP, a bare DIB or a metafile, or recurses into a layered
' image's children. Metafiles backed by temp files and color-keyed rasters are cached per instance
' and released by Clear and Dispose.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

''' <summary>
''' Holds one loaded character together with its playback state. Loading again goes through Clear
''' first, so nothing parsed from a previous container survives a reload. The timer is the Windows
''' Forms timer, so AutoTick runs on the message loop of the thread that created it.
''' </summary>
Public NotInheritable Class ActEngine
    Implements IDisposable

    ' Idle end poses; these can be changed at run time to tweak variance.
    Public Property IdleEndPoseA As Integer = 1
    ''' <summary>
    ''' Pose used instead of IdleEndPoseA whenever the random draw in ChooseIdleEndPose is not below
    ''' IdleEndPoseAChance.
    ''' </summary>
    Public Property IdleEndPoseB As Integer = 9
    ''' <summary>
    ''' Probability of ending an idle run on IdleEndPoseA. It is clamped into 0..1 at each use, so
    ''' NaN or a negative value always gives pose B and any value above 1 always gives pose A.
    ''' </summary>
    Public Property IdleEndPoseAChance As Double = 0.75

    '=========================
    ' Public events
    '=========================

    Public Event PoseChanged(ByVal poseId As Integer)      ' fired each time the current pose changes (during playback)
    ''' <summary>
    ''' Raised in BeginAutoAction before the event list is built, so handlers still see
    ''' CurrentPoseId from the previous action.
    ''' </summary>
    Public Event ActionStarted(ByVal actionId As Integer)
    ''' <summary>
    ''' Raised either when AutoTick reaches EndOfAnim or at once from BeginAutoAction when the
    ''' action yields no events.
    ''' </summary>
    Public Event ActionFinished(ByVal actionId As Integer) ' Done with last pose of the action

    '=========================
    ' Public state / metadata
    '=========================

    ' Last pose reached by the engine (via Action playback).
    Public ReadOnly Property CurrentPoseId() As Integer
        Get
            Return _currentPoseId
        End Get
    End Property
    ''' <summary>
    ''' -1 means no pose has been shown since construction or the last Clear.
    ''' </summary>
    Private _currentPoseId As Integer = -1

    ' Idle option
    Public Property AutoIdleEnabled As Boolean = True

    ' Visibility state
    Public ReadOnly Property IsHidden() As Boolean
        Get
            Return _isHidden
        End Get
    End Property

    ' Character stage size from TOC_FILEATTRIBUTES (twips)
    Public ReadOnly Property TwipsWidth() As Integer
        Get
            Return _twipsWidth
        End Get
    End Property

    Public ReadOnly Property TwipsHeight() As Integer
        Get
            Return _twipsHeight
        End Get
    End Property

    ' Default image to show with this character
    Public ReadOnly Property ImageShow() As Integer
        Get
            Return _imageShow
        End Get
    End Property

    ' Default action/animation to play
    Public ReadOnly Property ActionDefault() As Integer
        Get
            Return _actionDefault
        End Get
    End Property

    ' Number of sounds available
    Public ReadOnly Property SoundCount() As Integer
        Get
            If _soundOffsets Is Nothing Then Return 0
            ' The sound directory keeps a terminating end offset, so four entries describe three
            ' sounds. Math.Max keeps a one-entry array from reporting -1.
            Return Math.Max(0, _soundOffsets.Length - 1)
        End Get
    End Property

    ''' <summary>
    ''' Returns 0..32766, the scale against which a JUMP step's second argument is compared in
    ''' GetActionEvents. A System.Random instance must not be used from several threads at once, so
    ''' every draw goes through _rngLock.
    ''' </summary>
    Private Function NextJumpRandom0To32766() As Integer
        SyncLock _rngLock
            Return _rng.Next(32767)
        End SyncLock
    End Function

    ''' <summary>
    ''' Draws one uniform number and picks pose A when it falls below the clamped chance. With a
    ''' chance of 0.75, a draw of 0.6 gives IdleEndPoseA and a draw of 0.8 gives IdleEndPoseB.
    ''' </summary>
    Private Function ChooseIdleEndPose() As Integer
        Dim u As Double
        SyncLock _rngLock
            u = _rng.NextDouble() ' 0..1
        End SyncLock

        Dim p As Double = IdleEndPoseAChance
        If Double.IsNaN(p) OrElse p < 0 Then p = 0
        If p > 1 Then p = 1

        If u < p Then
            Return IdleEndPoseA
        Else
            Return IdleEndPoseB
        End If
    End Function

    ' TOC container version (FileVersion structure)
    Public ReadOnly Property ContainerVersion() As UShort
        Get
            ' Returns only the major word; CharacterVersion combines major and minor.
            Return _containerVersionMajor
        End Get
    End Property

    Public ReadOnly Property ContainerVersionMajor() As UShort
        Get
            Return _containerVersionMajor
        End Get
    End Property

    Public ReadOnly Property ContainerVersionMinor() As UShort
        Get
            Return _containerVersionMinor
        End Get
    End Property

    ' Actor header version (first word of the actor stream)
    Public ReadOnly Property ActorHeaderVersion() As UShort
        Get
            Return _actorHeaderVersion
        End Get
    End Property

    ' Combined / display version from container + actor data.
    ' Used as "character version" in UI.
    Public ReadOnly Property CharacterVersion() As String
        Get
            ' Container 2 and 0 with actor header word 3 gives "2.0 (Actor 3)"; with a header word
            ' of 0 the result is just "2.0".
            Dim s As String = _containerVersionMajor.ToString() & "." & _containerVersionMinor.ToString()

            ' If we actually read an Actor header word, append it.
            If _actorHeaderVersion <> 0 Then
                Return s & " (Actor " & _actorHeaderVersion.ToString() & ")"
            End If

            Return s
        End Get
    End Property

    ' ACS name from header
    Public ReadOnly Property CharacterName() As String
        Get
            Return If(_characterName, "")
        End Get
    End Property
    Private _characterName As String = ""

    ''' <summary>
    ''' Three fallbacks, each gated by LooksLikeHumanText, so the result is either passing text or
    ''' "". LoadFromBytes calls it after the phrase directory is parsed, which the first two stages
    ''' need.
    ''' </summary>
    Private Function ExtractDescription() As String
        ' 1) Merged "human string" (most characters succeed here)
        Dim merged As String = ""
        ' Only the first definition of each listed phrase id is read. The longest passing string
        ' wins, and on equal length the earlier id is kept because the comparison is strict.
        Dim candidates As Integer() = {0, 1, 2, 3, 10, 11, 12, 20, 100}
        For Each id In candidates
            Dim s As String = TryGetPhraseString(id)
            If LooksLikeHumanText(s) Then
                If s.Length > merged.Length Then merged = s
            End If
        Next
        ' When no candidate passed, merged is still "" and fails this check, so the phrase scan
        ' runs.
        If LooksLikeHumanText(merged) Then Return merged.Trim()

        ' 2) Scan all phrases and pick the best normal text
        Dim best As String = ScanAllPhrasesForBest()
        If LooksLikeHumanText(best) Then Return best.Trim()

        ' 3) Last resort: extract best UTF-16LE text blob from the raw ACT data
        Dim blob As String = ExtractBestUnicodeRun(_actorBytes)
        If LooksLikeHumanText(blob) Then Return blob.Trim()

        Return ""
    End Function

    ''' <summary>
    ''' Scores every passing first-definition string as its length plus twice its space count.
    ''' "Hello there friend" has 18 characters and 2 spaces and scores 22. Only a strictly higher
    ''' score replaces the current best.
    ''' </summary>
    Private Function ScanAllPhrasesForBest() As String
        If _phraseInfos Is Nothing OrElse _phrasePtrs Is Nothing OrElse _phrasesBytes Is Nothing Then Return ""

        Dim best As String = ""

        For Each phraseId In _phraseInfos.Keys
            Dim s As String = TryGetPhraseString(phraseId)
            If LooksLikeHumanText(s) Then
                ' prefer "more words" : longer strings tend to be the description
                Dim scoreA As Integer = s.Length + CountChar(s, " "c) * 2
                Dim scoreB As Integer = best.Length + CountChar(best, " "c) * 2
                If scoreA > scoreB Then best = s
            End If
        Next

        Return best
    End Function

    Private Shared Function CountChar(s As String, ch As Char) As Integer
        If String.IsNullOrEmpty(s) Then Return 0

        Dim n As Integer = 0

        For i As Integer = 0 To s.Length - 1
            If s(i) = ch Then n += 1
        Next

        Return n
    End Function

    ''' <summary>
    ''' Reads only the first definition of a phrase, at FirstPtrIndex, with no token expansion. It
    ''' decodes the bytes as UTF-16LE, strips NULs, and switches to an ASCII decode when only the
    ''' ASCII result passes LooksLikeHumanText. Any missing directory, bad index or out-of-range
    ''' span returns "".
    ''' </summary>
    Private Function TryGetPhraseString(phraseId As Integer) As String
        If _phraseInfos Is Nothing OrElse _phrasePtrs Is Nothing OrElse _phrasesBytes Is Nothing Then Return ""

        Dim dir As DirInfo
        If Not _phraseInfos.TryGetValue(phraseId, dir) Then Return ""
        If dir.Defs <= 0 Then Return ""

        Dim ptrIdx As Integer = dir.FirstPtrIndex
        If ptrIdx < 0 OrElse ptrIdx >= _phrasePtrs.Count Then Return ""

        Dim pt As DirPtr = _phrasePtrs(ptrIdx)
        ' Checking the full span here means SliceSafe never has to clamp, so a truncated phrase
        ' string is never returned.
        If pt.Offset < 0 OrElse pt.Offset + pt.Size > _phrasesBytes.Length Then Return ""

        Dim raw As Byte() = SliceSafe(_phrasesBytes, pt.Offset, pt.Size)
        If raw Is Nothing OrElse raw.Length = 0 Then Return ""

        ' Phrase blobs are UTF-16LE.
        Dim s As String = ""
        Try
            s = System.Text.Encoding.Unicode.GetString(raw)
        Catch
            s = ""
        End Try

        If s Is Nothing Then s = ""
        ' Removing NULs drops terminators and padding, which would otherwise count against the
        ' text heuristic and lengthen the string.
        s = s.Replace(ChrW(0), "").Trim()

        ' If Unicode decode produced something that doesn't look like "real text",
        ' try ASCII decode as a fallback and prefer it if it looks sane.
        If Not LooksLikeHumanText(s) Then
            Dim a As String = ""
            Try
                a = System.Text.Encoding.ASCII.GetString(raw)
            Catch
                a = ""
            End Try
            a = a.Replace(ChrW(0), "").Trim()
            If LooksLikeHumanText(a) Then
                Return a
            End If
        End If

        Return s
    End Function

    ''' <summary>
    ''' Scans raw bytes for runs of UTF-16LE code units that are printable ASCII or tab, LF or CR,
    ''' ending at a zero unit or any other value. A run needs at least 40 bytes (20 characters) and
    ''' must pass LooksLikeHumanText. The longest such run is returned. Inputs under 32 bytes give
    ''' "".
    ''' </summary>
    Private Shared Function ExtractBestUnicodeRun(data As Byte()) As String
        If data Is Nothing OrElse data.Length < 32 Then Return ""

        Dim best As String = ""
        Dim i As Integer = 0

        ' Stopping at Length - 4 keeps data(i + 1) readable and leaves room for at least one code
        ' unit.
        While i <= data.Length - 4
            ' Find something that looks like the start of a UTF-16LE string
            If data(i + 1) = 0 Then
                Dim strStart As Integer = i
                Dim j As Integer = i

                ' Bounded at Length - 2 so the high byte of each unit is always readable.
                While j <= data.Length - 2
                    ' Read one little-endian UInt16
                    Dim lo As Byte = data(j)
                    Dim hi As Byte = data(j + 1)
                    Dim ch As Integer = lo Or (CInt(hi) << 8)

                    If ch = 0 Then Exit While

                    Select Case ch
                        Case 9, 10, 13
                            ' tab / LF / CR
                        Case 32 To 126
                            ' fine
                        Case Else
                            Exit While
                    End Select

                    j += 2
                End While

                ' Length in bytes, not characters: a 25-character run is 50 bytes and meets the
                ' 40-byte minimum.
                Dim len As Integer = j - strStart

                If len >= 40 Then
                    Dim s As String = ""
                    Try
                        s = System.Text.Encoding.Unicode.GetString(data, strStart, len)
                    Catch
                        s = ""
                    End Try

                    s = s.Replace(ChrW(0), "").Trim()

                    If LooksLikeHumanText(s) Then
                        If s.Length > best.Length Then best = s
                    End If
                End If

                ' Jump past this blob
                i = j + 2
            Else
                i += 1
            End If
        End While

        Return best
    End Function


    ''' <summary>
    ''' Reads up to maxLen bytes or to the first NUL, whichever comes first, clamped to the end of
    ''' the array. A start out of range or a NUL at start gives "", and a negative maxLen counts as
    ''' 0.
    ''' </summary>
    Private Shared Function ReadNullTermAscii(data As Byte(), start As Integer, maxLen As Integer) As String
        If data Is Nothing OrElse start < 0 OrElse start >= data.Length Then Return ""
        Dim limit As Integer = Math.Min(data.Length, start + Math.Max(0, maxLen))
        Dim i As Integer = start
        While i < limit AndAlso data(i) <> 0
            i += 1
        End While
        If i <= start Then Return ""
        Return System.Text.Encoding.ASCII.GetString(data, start, i - start).Trim()
    End Function

    ''' <summary>
    ''' Passes only strings of at least 10 characters in which at least 85% are tab, CR, LF or code
    ''' points 32..126. With 20 characters, 17 good ones give exactly 0.85 and pass, while 16 give
    ''' 0.80 and fail. Letters outside ASCII count against the text.
    ''' </summary>
    Private Shared Function LooksLikeHumanText(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False

        ' Too short is usually not a description
        If s.Length < 10 Then Return False

        Dim ok As Integer = 0

        For Each ch As Char In s
            If ch = vbTab OrElse ch = vbCr OrElse ch = vbLf Then
                ok += 1
            ElseIf ch >= " "c AndAlso ch < ChrW(127) Then
                ok += 1
            End If
        Next

        Dim ratio As Double = ok / Math.Max(1, s.Length)

        ' Require "mostly normal text"
        If ratio < 0.85 Then Return False

        Return True
    End Function


    ' Description (attribute)
    Public ReadOnly Property CharacterDescription() As String
        Get
            Return If(_characterDescription, "")
        End Get
    End Property
    Private _characterDescription As String = ""

    ' Animation count
    Public ReadOnly Property CharacterAnimationCount() As Integer
        Get
            ' Counts distinct action ids, because ParseActionDirectory keeps only the first entry
            ' for a duplicate id.
            If _actionInfos Is Nothing Then Return 0
            Return _actionInfos.Count
        End Get
    End Property

    ''' <summary>
    ''' Creates the timer once and attaches AutoTick. After Clear has disposed it, the next call
    ''' creates a new one. The timer is not started here; BeginAutoAction starts it once there are
    ''' events to play.
    ''' </summary>
    Public Sub StartAutoPlayback(Optional ByVal startWithIdle As Boolean = True)
        If _autoTimer Is Nothing Then
            _autoTimer = New Timer()
            ' Run immediately each time; we control the
            ' actual event spacing by changing Interval.
            _autoTimer.Interval = 1
            AddHandler _autoTimer.Tick, AddressOf AutoTick
        End If

        _autoRunning = True

        ' Respect AutoIdleEnabled via PlayIdle()
        If startWithIdle AndAlso AutoIdleEnabled Then
            PlayIdle()
        End If
    End Sub

    ''' <summary>
    ''' Stops ticking and forgets the current action, so IsBusyPlayingNonIdle is false afterwards.
    ''' The pending queue is left as it is; Clear is what empties it.
    ''' </summary>
    Public Sub StopAutoPlayback()
        _autoRunning = False

        If _autoTimer IsNot Nothing Then
            _autoTimer.Stop()
        End If

        _autoQueue = Nothing
        _autoIndex = 0
        _autoActionId = -1
        _autoIsIdle = False
    End Sub

    ''' <summary>
    ''' Passing startWithIdle False avoids calling back into PlayIdle from StartAutoPlayback. When
    ''' idle is allowed, BeginAutoAction replaces whatever is playing, including a non-idle action,
    ''' rather than waiting for it.
    ''' </summary>
    Public Sub PlayIdle()
        ' Ensure playback is running as a convenience
        If Not _autoRunning Then
            StartAutoPlayback(startWithIdle:=False)
        End If

        ' Respect the setting as well
        If Not AutoIdleEnabled Then Return

        ' Don't idle while hidden
        If _isHidden Then Return

        ' Idle always starts fresh. Do NOT queue idle if busy.
        BeginAutoAction(IdleActionId, True)
    End Sub

    ''' <summary>
    ''' Example: requesting action 3 while action 31 plays as a non-idle action empties the pending
    ''' queue and leaves 3 as its only entry. Requesting any action while idle plays starts it at
    ''' once, cutting idle off. With queueIfBusy False the pending queue is emptied and the current
    ''' action is interrupted.
    ''' </summary>
    Public Sub PlayAction(actionId As Integer, Optional queueIfBusy As Boolean = True)
        If Not _autoRunning Then
            StartAutoPlayback(startWithIdle:=False)
        End If

        ' Show/hide actions requested while another show/hide action is playing
        ' cancel other pending actions and are queued alone.
        Dim isShowHide As Boolean = _showHideActions.Contains(actionId)

        ' Checked before queueIfBusy, so a show or hide request during a show or hide action is
        ' always queued alone, whatever the caller passed.
        If isShowHide AndAlso IsBusyPlayingNonIdle() AndAlso _showHideActions.Contains(_autoActionId) Then
            _pendingActions.Clear()
            _pendingActions.Enqueue(actionId)
            Return
        End If

        If queueIfBusy AndAlso IsBusyPlayingNonIdle() Then
            _pendingActions.Enqueue(actionId)
        Else
            ' Not busy (or explicitly allowed to interrupt): play immediately.
            _pendingActions.Clear()
            BeginAutoAction(actionId, False)
        End If
    End Sub

    ''' <summary>
    ''' Idle never counts as busy, so actions never wait behind it. An action counts as busy from
    ''' BeginAutoAction until StopAutoPlayback or until ContinueAfterActionFinished sets
    ''' _autoActionId to -1.
    ''' </summary>
    Private Function IsBusyPlayingNonIdle() As Boolean
        If _autoQueue Is Nothing Then Return False
        If _autoActionId < 0 Then Return False
        If _autoIsIdle Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Stopping first means the previous action's remaining interval is not carried over; the later
    ''' Start begins a fresh countdown using the interval PrimeFirstPoseAndInterval just set.
    ''' </summary>
    Private Sub BeginAutoAction(actionId As Integer, isIdle As Boolean)
        If _autoTimer IsNot Nothing Then
            _autoTimer.Stop()
        End If

        _autoActionId = actionId
        _autoIsIdle = isIdle

        ' Show actions clear the hidden state as they begin, so a show action is not blocked by
        ' the hidden checks and its frames are meant to be seen. Hide actions set hidden only at
        ' their end, in AutoTick.
        If _showActions.Contains(actionId) Then
            _isHidden = False
        End If

        RaiseEvent ActionStarted(actionId)

        ' The list is rebuilt on every start, so JUMP steps take a new random path each time an
        ' action plays.
        _autoQueue = GetActionEvents(actionId, isIdle)
        _autoIndex = 0

        ' The first pose, and any sounds before it, go out synchronously, so PoseChanged fires
        ' before any timer delay.
        PrimeFirstPoseAndInterval()

        ' An unknown or unreadable action yields an empty list; finishing at once lets pending
        ' actions still run. An empty idle action finishes once and is not begun again.
        If _autoQueue Is Nothing OrElse _autoQueue.Count = 0 Then
            RaiseEvent ActionFinished(actionId)

            If Not isIdle Then
                ContinueAfterActionFinished()
            End If
        Else
            If _autoTimer IsNot Nothing Then
                _autoTimer.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Consumes one event per tick. A pose sets the next interval to its hold time; a sound plays
    ''' asynchronously and the next event follows after 1 ms; EndOfAnim stops the timer and hands
    ''' control to ContinueAfterActionFinished.
    ''' </summary>
    Private Sub AutoTick(ByVal sender As Object, ByVal e As EventArgs)
        If Not _autoRunning OrElse _autoQueue Is Nothing Then
            If _autoTimer IsNot Nothing Then
                _autoTimer.Stop()
            End If
            Exit Sub
        End If

        ' A list built by GetActionEvents always ends with EndOfAnim, which stops the timer first,
        ' so this guard covers an index moved out of range by other code.
        If _autoIndex < 0 OrElse _autoIndex >= _autoQueue.Count Then
            If _autoTimer IsNot Nothing Then
                _autoTimer.Stop()
            End If
            Exit Sub
        End If

        Dim ev As ActEvent = _autoQueue(_autoIndex)
        _autoIndex += 1

        Select Case ev.Type
            Case ActEvent.Kind.Pose
                _currentPoseId = ev.PoseId
                RaiseEvent PoseChanged(_currentPoseId)

                Dim delayMs As Integer = ev.DelayMs
                ' A hold of 0, as on the idle end pose, is raised to 1 because the Windows Forms
                ' timer rejects intervals below 1.
                If delayMs < 1 Then delayMs = 1
                _autoTimer.Interval = delayMs

            Case ActEvent.Kind.Sound
                PlaySoundById(ev.SoundId, asyncPlay:=True)
                _autoTimer.Interval = 1

            Case ActEvent.Kind.EndOfAnim
                _autoTimer.Stop()

                ' Apply visibility policy when the action requests it
                Dim finishedId As Integer = _autoActionId

                ' Visibility changes only after the last event, so a hide animation stays on
                ' screen while it plays. The hide and show sets share no ids, so the order of the
                ' two checks does not change the result.
                If _hideActions.Contains(finishedId) Then
                    _isHidden = True
                ElseIf _showActions.Contains(finishedId) Then
                    _isHidden = False
                End If

                RaiseEvent ActionFinished(finishedId)

                ContinueAfterActionFinished()

            Case Else
                ' Event kinds with no handling are skipped with a 1 ms wait.
                _autoTimer.Interval = 1
        End Select
    End Sub

    ''' <summary>
    ''' Pending actions run first in FIFO order. Idle resumes only if enabled and the character is
    ''' not hidden. When nothing follows, the finished action no longer counts as busy.
    ''' </summary>
    Private Sub ContinueAfterActionFinished()
        ' Prefer queued actions.
        If _pendingActions.Count > 0 Then
            Dim nextId As Integer = _pendingActions.Dequeue()
            BeginAutoAction(nextId, False)
            Return
        End If

        ' Otherwise, resume idle unless we're hidden.
        If AutoIdleEnabled AndAlso Not _isHidden Then
            ' Each finished idle run returns here, so idle repeats with a new random JUMP path and
            ' end pose each round until an action, StopAutoPlayback, hiding or AutoIdleEnabled =
            ' False ends the cycle.
            PlayIdle()
        Else
            _autoActionId = -1
        End If
    End Sub

    ''' <summary>
    ''' Plays leading sound events at once and stops after the first pose, which sets the timer
    ''' interval. It stops in front of an EndOfAnim without consuming it, so the first tick handles
    ''' it. Example: [Sound 4, Pose 7 hold 100, EndOfAnim] plays sound 4, raises pose 7, sets 100 ms
    ''' and leaves _autoIndex at 2.
    ''' </summary>
    Private Sub PrimeFirstPoseAndInterval()
        If _autoQueue Is Nothing OrElse _autoQueue.Count = 0 Then Exit Sub
        ' Without a timer nothing is primed and _autoIndex stays 0. The public entry points always
        ' create the timer before BeginAutoAction runs.
        If _autoTimer Is Nothing Then Exit Sub

        While _autoIndex < _autoQueue.Count
            Dim ev As ActEvent = _autoQueue(_autoIndex)

            If ev.Type = ActEvent.Kind.Pose Then
                _currentPoseId = ev.PoseId
                RaiseEvent PoseChanged(_currentPoseId)

                Dim delayMs As Integer = ev.DelayMs
                If delayMs < 1 Then delayMs = 1
                _autoTimer.Interval = delayMs

                _autoIndex += 1
                Exit While

            ElseIf ev.Type = ActEvent.Kind.Sound Then
                PlaySoundById(ev.SoundId, asyncPlay:=True)
                _autoIndex += 1

            Else
                Exit While
            End If
        End While
    End Sub

    Private _autoTimer As Timer
    ''' <summary>
    ''' Flat event list of the current action; Nothing when nothing plays.
    ''' </summary>
    Private _autoQueue As List(Of ActEvent)
    ''' <summary>
    ''' Index of the next event for AutoTick to process.
    ''' </summary>
    Private _autoIndex As Integer
    ''' <summary>
    ''' Gate for AutoTick: a tick arriving while this is False stops the timer and does nothing
    ''' else.
    ''' </summary>
    Private _autoRunning As Boolean


    ' ACS actions and condition we need to keep track of regarding a character's visibility.

    Private _autoActionId As Integer = -1
    ''' <summary>
    ''' True while the idle action plays, which lets PlayAction treat the current action as
    ''' interruptible.
    ''' </summary>
    Private _autoIsIdle As Boolean
    ''' <summary>
    ''' FIFO of action ids waiting for the current non-idle action to finish.
    ''' </summary>
    Private ReadOnly _pendingActions As New Queue(Of Integer)()

    ''' <summary>
    ''' Shared by all instances and filled once in the Shared constructor.
    ''' </summary>
    Private Shared ReadOnly _showHideActions As New HashSet(Of Integer)()
    Private Shared ReadOnly _hideActions As New HashSet(Of Integer)()
    Private Shared ReadOnly _showActions As New HashSet(Of Integer)()

    Shared Sub New()
        ' Actions that change the visibility while being played

        ' Should cancel other actions
        _showHideActions.Add(2)
        _showHideActions.Add(3)
        _showHideActions.Add(31)
        _showHideActions.Add(32)

        ' Switches to hidden
        _hideActions.Add(3)
        _hideActions.Add(31)

        ' Switches to shown
        _showActions.Add(2)
        _showActions.Add(32)
    End Sub

    ''' <summary>
    ''' Becomes True only when a hide action finishes; a show action starting or finishing, or
    ''' Clear, sets it back to False.
    ''' </summary>
    Private _isHidden As Boolean = False

    '=========================
    ' Internal fields
    '=========================

    ' ACS container words
    Private _containerVersionMajor As UShort
    ''' <summary>
    ''' Copied from the container header in LoadFromBytes; zero after Clear.
    ''' </summary>
    Private _containerVersionMinor As UShort
    Private _actorHeaderVersion As UShort

    ' Root ACT copy (for description)
    Private _actorBytes As Byte()

    ' Image part (meta + children)
    Private _imagesBytes As Byte()
    ''' <summary>
    ''' Keeps each image directory entry's two flag bits; GetImageSpan separates flags from offset.
    ''' The last entry is the end offset and equals the image data length.
    ''' </summary>
    Private _imageDirRaw As UInteger()

    ' Sound part (+ its directory offsets)
    Private _soundsBytes As Byte()
    ''' <summary>
    ''' Start offsets of each sound inside _soundsBytes, ending with the data length; Nothing when
    ''' the sound directory was rejected.
    ''' </summary>
    Private _soundOffsets As Integer()

    ' Animation part (header + directories), phrase part
    Private _animsBytes As Byte()
    ''' <summary>
    ''' Keyed by action id. Each entry points at a run of DirPtr records in _actionPtrs, whose
    ''' offsets are relative to _animsBytes.
    ''' </summary>
    Private _actionInfos As Dictionary(Of Integer, DirInfo)
    Private _actionPtrs As List(Of DirPtr)
    Private _phrasesBytes As Byte()
    ''' <summary>
    ''' Same structure as the action directory, with offsets relative to _phrasesBytes; all three
    ''' phrase fields are Nothing when the container has no phrase directory.
    ''' </summary>
    Private _phraseInfos As Dictionary(Of Integer, DirInfo)
    Private _phrasePtrs As List(Of DirPtr)

    ' Stage size (twips)
    Private _twipsWidth As Integer
    Private _twipsHeight As Integer
    Private _pixelWidth As Integer
    Private _pixelHeight As Integer
    Private _imageShow As Integer
    Private _actionDefault As Integer

    ''' <summary>
    ''' Metafiles keyed by image id. Each entry owns its temp file, and Clear disposes and deletes
    ''' them.
    ''' </summary>
    Private ReadOnly _mfCache As New Dictionary(Of Integer, CachedMetafile)

    ' Small random source for JUMP semantics.
    Private ReadOnly _rng As New Random()
    Private ReadOnly _rngLock As New Object()

    Private _dragStartScreen As Point
    Private _dragOrigin As Point

    ''' <summary>
    ''' Compared against the first word of the container; any other value makes LoadFromBytes throw.
    ''' </summary>
    Private Const MAGIC_LP As UShort = &H504C
    ''' <summary>
    ''' First word of an image blob that marks a layered image made of child images.
    ''' </summary>
    Private Const TYPE_IMAGE_PARTS As UShort = &H14

    ' placeable metafile header
    Private Const PLACEABLE_KEY As UInteger = &H9AC6CDD7UI
    ''' <summary>
    ''' Used by the metafile fallback, which strips this many leading bytes when the blob starts
    ''' with PLACEABLE_KEY.
    ''' </summary>
    Private Const PLACEABLE_HEADER_SIZE As Integer = 22

    ''' <summary>
    ''' Used by PlayIdle and GetIdleEvents as the action played for idle.
    ''' </summary>
    Public Const IdleActionId As Integer = 1

    ' ACT animation step commands
    Private Const CMD_POSE As UShort = 0
    Private Const CMD_JUMP As UShort = 1
    Private Const CMD_SOUND As UShort = 2

    ' Keep file on disk while in use (Metafile keeps a live handle)
    Private NotInheritable Class CachedMetafile
        Implements IDisposable

        Public ReadOnly TempPath As String
        Public ReadOnly Mf As Metafile


        Public Sub New(tempPath As String, mf As Metafile)
            Me.TempPath = tempPath
            Me.Mf = mf
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                If Mf IsNot Nothing Then Mf.Dispose()
            Finally
                If TempPath IsNot Nothing Then
                    Try
                        File.Delete(TempPath)
                    Catch
                    End Try
                End If
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Called with SND_MEMORY, so the byte array is passed as a pointer to an in-memory WAV image
    ''' rather than a name.
    ''' </summary>
    <DllImport("winmm.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function PlaySound(ByVal pszSound As Byte(), ByVal hmod As IntPtr, ByVal fdwSound As UInteger) As Boolean
    End Function

    ' PlaySound flags we use:
    Private Const SND_SYNC As UInteger = &H0UI      ' play synchronously
    Private Const SND_ASYNC As UInteger = &H1UI      ' play asynchronously
    Private Const SND_NODEFAULT As UInteger = &H2UI      ' no default on failure
    Private Const SND_MEMORY As UInteger = &H4UI      ' sound is in memory image

    ' The WAV image of the last sound, pinned while it may still play.
    Private _soundPin As GCHandle

    ' Load an ACT container from disk.
    Public Sub Load(ByVal actPath As String)
        If String.IsNullOrEmpty(actPath) Then
            Throw New ArgumentNullException("actPath")
        End If

        Dim bytes As Byte() = IO.File.ReadAllBytes(actPath)

        LoadFromBytes(bytes)
    End Sub

    ' Core loader - parses the header and then:
    '   - slices image, sound, animation and phrase parts into memory
    '   - parses their directories
    '   - reads width/height from TOC_FILEATTRIBUTES
    Public Sub LoadFromBytes(ByVal bytes As Byte())
        ' Ensure we are in a known, empty state before using any helpers
        ' that depend on _actorBytes (ReadU16Safe, ReadU32Safe, etc.).
        Clear()

        If bytes Is Nothing OrElse bytes.Length < 24 Then
            ' Inputs shorter than this cannot hold the header words and the first offsets.
            Throw New InvalidDataException("File too small.")
        End If

        ' In this overload we treat 'bytes' as the root ACT container
        _actorBytes = bytes

        Dim pos As Integer = 0

        ' Read ACS stream header words
        Dim magic As UShort = ReadU16Safe(pos)
        pos += 2
        Dim verMajor As UShort = ReadU16Safe(pos)
        pos += 2
        Dim verMinor As UShort = ReadU16Safe(pos)
        pos += 2
        Dim partCount As UShort = ReadU16Safe(pos)
        pos += 2
        Dim wAgentNameLen As UShort = ReadU16Safe(pos)
        pos += 2

        If magic <> MAGIC_LP Then
            Throw New InvalidDataException("Not an ACT container (bad magic).")
        End If

        If partCount < 1 Then
            Throw New InvalidDataException("ACT container has no files.")
        End If

        ' Record container version (FileVersion at container level).
        _containerVersionMajor = verMajor
        _containerVersionMinor = verMinor

        ' ACS name from header, ASCII not Unicode, used as character name.
        _characterName = ReadNullTermAscii(_actorBytes, pos + 4 * (partCount + 1), 128)

        Dim offs As Integer() = New Integer(partCount) {}
        For i As Integer = 0 To partCount
            offs(i) = CInt(ReadU32Safe(pos))
            pos += 4
        Next

        ' Skip the agent name
        pos += wAgentNameLen

        Dim p0 As Integer = offs(0)       ' start of the actor stream
        Dim p1 As Integer = offs(1)       ' end of the actor stream
        If p0 < 0 OrElse p1 <= p0 OrElse p1 > bytes.Length Then
            Throw New InvalidDataException("ACT container offsets are invalid.")
        End If

        ' Parse the actor stream header to get the attributes and character width/height (twips)
        Dim posStream As Integer = p0

        ' Offset reads from here on are absolute positions in the whole array, starting at the
        ' actor stream start p0.
        _actorHeaderVersion = ReadU16AbsSafe(posStream)
        posStream += 2
        posStream += 2

        Dim imageShowId As UShort = ReadU16AbsSafe(posStream)
        posStream += 2
        Dim actionDefaultId As UShort = ReadU16AbsSafe(posStream)
        posStream += 2

        ' TOC_FILEATTRIBUTES
        ' Both stage dimensions are stored as signed words in twips.
        Dim twipsX As Short = ReadS16AbsSafe(posStream)
        posStream += 2
        Dim twipsY As Short = ReadS16AbsSafe(posStream)
        posStream += 2

        ' default pixel size
        Dim defaultPixelWidth As Short = ReadS16AbsSafe(posStream)
        posStream += 2
        Dim defaultPixelHeight As Short = ReadS16AbsSafe(posStream)
        posStream += 2

        ' Skips 22 bytes of actor header fields that this loader does not read.
        posStream += 4
        posStream += 4
        posStream += 8
        posStream += 6

        ' Part offsets in the actor header are relative to the actor stream: with p0 = 100 and an
        ' image offset of 40, image data starts at byte 140.
        Dim baseOffset As Integer = p0

        Dim offsImages As Integer = CInt(ReadU32AbsSafe(posStream))
        posStream += 4
        Dim offsImageDir As Integer = CInt(ReadU32AbsSafe(posStream))
        posStream += 4
        Dim offsSounds As Integer = CInt(ReadU32AbsSafe(posStream))
        posStream += 4
        Dim offsSoundDir As Integer = CInt(ReadU32AbsSafe(posStream))
        posStream += 4
        Dim offsAnims As Integer = CInt(ReadU32AbsSafe(posStream))
        posStream += 4
        Dim offsAnimDir As Integer = CInt(ReadU32AbsSafe(posStream))
        posStream += 4
        Dim offsPhrases As Integer = CInt(ReadU32AbsSafe(posStream))
        posStream += 4
        Dim offsPhraseDir As Integer = CInt(ReadU32AbsSafe(posStream))
        posStream += 4

        Dim adjImages As Integer = baseOffset + offsImages
        Dim adjImageDir As Integer = baseOffset + offsImageDir
        Dim adjSounds As Integer = baseOffset + offsSounds
        Dim adjSoundDir As Integer = baseOffset + offsSoundDir
        Dim adjAnims As Integer = baseOffset + offsAnims
        Dim adjAnimDir As Integer = baseOffset + offsAnimDir
        Dim adjPhrases As Integer = baseOffset + offsPhrases
        Dim adjPhraseDir As Integer = baseOffset + offsPhraseDir

        ' Each part must start no earlier than the part before it and no later than the end of the
        ' actor stream, so every length derived below (next start minus this start) is zero or
        ' more. The image start must also lie inside the array.
        If Not (IsRangeValid(bytes, adjImages, 0) AndAlso adjImageDir >= adjImages) OrElse adjImageDir > p1 Then
            Throw New InvalidDataException("Invalid image offsets.")
        End If
        If adjSounds < adjImageDir OrElse adjSounds > p1 Then
            Throw New InvalidDataException("Invalid sound offsets.")
        End If
        If adjSoundDir < adjSounds OrElse adjSoundDir > p1 Then
            Throw New InvalidDataException("Invalid sound dir offsets.")
        End If
        If adjAnims < adjSoundDir OrElse adjAnims > p1 Then
            Throw New InvalidDataException("Invalid anim offsets.")
        End If
        If adjAnimDir < adjAnims OrElse adjAnimDir > p1 Then
            Throw New InvalidDataException("Invalid anim dir offsets.")
        End If
        If adjPhrases < adjAnimDir OrElse adjPhrases > p1 Then
            Throw New InvalidDataException("Invalid phrase offsets.")
        End If

        ' Last part (phrase directory) might be absent; clamp it
        If adjPhraseDir < adjPhrases OrElse adjPhraseDir > p1 Then adjPhraseDir = adjPhrases

        ' Each part ends where the next one starts: image data runs up to the image directory,
        ' that directory up to the sounds, and so on. The phrase directory runs to the end of the
        ' actor stream.
        _imagesBytes = SliceSafe(bytes, adjImages, adjImageDir - adjImages)
        Dim imgDirBytes As Byte() = SliceSafe(bytes, adjImageDir, adjSounds - adjImageDir)

        ' Parse image directory (validate)
        _imageDirRaw = ParseOffsetDirectoryStrictRaw(imgDirBytes, _imagesBytes.Length, "Image directory")

        _soundsBytes = SliceSafe(bytes, adjSounds, adjSoundDir - adjSounds)
        Dim sndDirBytes As Byte() = SliceSafe(bytes, adjSoundDir, adjAnims - adjSoundDir)
        ' Unlike the image directory, a bad sound directory only yields Nothing, so loading goes
        ' on with SoundCount at 0.
        _soundOffsets = ParseOffsetDirectoryPermissive(sndDirBytes, _soundsBytes.Length)

        _animsBytes = SliceSafe(bytes, adjAnims, adjAnimDir - adjAnims)
        Dim actionDirBytes As Byte() = SliceSafe(bytes, adjAnimDir, adjPhrases - adjAnimDir)
        ' Offsets in the parsed action pointers are relative to _animsBytes.
        ParseActionDirectory(actionDirBytes)

        If adjPhraseDir > adjPhrases Then
            _phrasesBytes = SliceSafe(bytes, adjPhrases, adjPhraseDir - adjPhrases)
            Dim phraseDirBytes As Byte() = SliceSafe(bytes, adjPhraseDir, p1 - adjPhraseDir)
            ParsePhraseDirectory(phraseDirBytes)
        Else
            _phrasesBytes = Nothing
            _phraseInfos = Nothing
            _phrasePtrs = Nothing
        End If

        ' Stage size, default pixel size, action and image to show
        _twipsWidth = Math.Max(1, CInt(twipsX))
        _twipsHeight = Math.Max(1, CInt(twipsY))
        _pixelWidth = Math.Max(1, CInt(defaultPixelWidth))
        _pixelHeight = Math.Max(1, CInt(defaultPixelHeight))
        _imageShow = imageShowId
        _actionDefault = actionDefaultId

        ' description
        _characterDescription = ExtractDescription()

        ' Reset PickMe cache state
        _pickMePhraseId = -1
        _pickMeCache = Nothing
    End Sub

    '=========================
    ' Actions API
    '=========================

    ' Return sorted list of available action ids
    Public Function GetActions() As Integer()
        ' Returns an empty array, never Nothing, when no actions are loaded.
        If _actionInfos Is Nothing OrElse _actionInfos.Count = 0 Then Return New Integer(-1) {}

        Dim ids(_actionInfos.Count - 1) As Integer
        Dim i As Integer = 0

        For Each kv In _actionInfos
            ids(i) = kv.Key
            i += 1
        Next

        ' Sorted ascending, independent of the order of entries in the directory.
        Array.Sort(ids)

        Return ids
    End Function

    ' Get events for a given action id
    Public Function GetActionEvents(actionId As Integer, Optional isIdle As Boolean = False) As List(Of ActEvent)
        If _actionInfos Is Nothing OrElse _actionPtrs Is Nothing OrElse _animsBytes Is Nothing Then
            Return New List(Of ActEvent)()
        End If

        Dim info As DirInfo
        Dim ptrIndex As Integer

        If Not _actionInfos.TryGetValue(actionId, info) OrElse info.Defs <= 0 Then
            Return New List(Of ActEvent)()
        Else
            ptrIndex = info.FirstPtrIndex
        End If

        If ptrIndex < 0 OrElse ptrIndex >= _actionPtrs.Count Then
            Return New List(Of ActEvent)()
        End If

        Dim ptr As DirPtr = _actionPtrs(ptrIndex)
        ' The full span must lie inside the animation part, so SliceSafe never truncates the step
        ' table.
        If ptr.Offset < 0 OrElse ptr.Offset + ptr.Size > _animsBytes.Length Then
            Return New List(Of ActEvent)()
        End If

        Dim blob = SliceSafe(_animsBytes, ptr.Offset, ptr.Size)

        ' Skip nLoops (WORD), then read nSteps (WORD)
        Dim pos As Integer = 0

        If blob.Length < 4 Then
            Return New List(Of ActEvent)()
        End If

        Dim nLoops As UShort = BitConverter.ToUInt16(blob, pos) : pos += 2
        Dim nSteps As UShort = BitConverter.ToUInt16(blob, pos) : pos += 2

        ' Each step: command, argument A, argument B
        Dim steps As New List(Of UShort())(nSteps)

        ' A step count of 0 runs no iterations, and the action yields only its trailing events.
        For i As Integer = 0 To nSteps - 1
            If pos + 6 > blob.Length Then
                Exit For
            End If
            Dim command As UShort = BitConverter.ToUInt16(blob, pos) : pos += 2
            Dim argA As UShort = BitConverter.ToUInt16(blob, pos) : pos += 2
            Dim argB As UShort = BitConverter.ToUInt16(blob, pos) : pos += 2
            steps.Add(New UShort() {command, argA, argB})
        Next

        ' Run the steps (sequences of poses, with interleaved random jumps).

        Dim result As New List(Of ActEvent)()

        ' Broken files may cause an endless loop; guard against that.
        Dim guard As Integer = 0
        ' Program counter
        Dim pc As Integer = 0

        ' At most 10000 steps are executed, so a JUMP cycle is cut off and the list still gets its
        ' trailing events. It holds at most 10000 step events plus two.
        While pc >= 0 AndAlso pc < steps.Count AndAlso guard < 10000
            guard += 1

            Dim row As UShort() = steps(pc)
            Dim instr As UShort = row(0)
            Dim a As Integer = row(1)
            Dim b As Integer = row(2)

            Select Case instr
                Case CMD_POSE
                    ' pose, holdMs
                    result.Add(ActEvent.Pose(a, b))
                    pc += 1

                Case CMD_SOUND
                    ' sound
                    result.Add(ActEvent.Sound(a))
                    pc += 1

                ' The first argument is the target step index and the second a threshold on the
                ' 0..32766 scale, taken when the draw is below it. A threshold of 16384 jumps
                ' about half the time, 0 never jumps and 32767 or more always jumps. A target
                ' outside the step table ends the program.
                Case CMD_JUMP
                    Dim r As Integer = NextJumpRandom0To32766()

                    If r < b Then
                        pc = a
                    Else
                        pc += 1
                    End If

                Case Else
                    pc += 1
            End Select
        End While

        ' The end pose has a hold of 0, which AutoTick raises to 1 ms before EndOfAnim is
        ' processed.
        If isIdle Then
            Dim endPoseId As Integer = ChooseIdleEndPose()
            result.Add(ActEvent.Pose(endPoseId, 0))
        End If

        ' End of animation.
        result.Add(ActEvent.EndOfAnim())

        Return result
    End Function

    ''' <summary>
    ''' Same as GetActionEvents for IdleActionId with the idle end pose appended.
    ''' </summary>
    Public Function GetIdleEvents() As List(Of ActEvent)
        Return GetActionEvents(IdleActionId, True)
    End Function

    '=========================
    ' Rendering
    '=========================

    ' Draw the given pose/image id into dest.
    Public Sub DrawPoseInto(ByVal g As Graphics, ByVal poseId As Integer, ByVal dest As Rectangle)
        If _imagesBytes Is Nothing OrElse _imageDirRaw Is Nothing Then Exit Sub

        ' _imageDirRaw has (imageCount + 1) dwords; the last is the terminating end offset.
        If poseId < 0 OrElse poseId >= (_imageDirRaw.Length - 1) Then Exit Sub
        If dest.Width <= 0 OrElse dest.Height <= 0 Then Exit Sub
        DrawPoseInternal(g, poseId, dest, 0)
    End Sub

    ''' <summary>
    ''' Decodes a blob whose first word is not TYPE_IMAGE_PARTS as a BMP file, then as a bare DIB,
    ''' then as a metafile. A layered blob holds a child count followed by 10-byte records: a child
    ''' image id and a dirty rectangle in stage twips, which is scaled into dest before recursing.
    ''' </summary>
    Private Sub DrawPoseInternal(ByVal g As Graphics, ByVal poseId As Integer, ByVal dest As Rectangle, ByVal depth As Integer)
        ' Caps nesting at 12 levels, so a child chain that refers back to itself ends.
        If depth > 12 Then Exit Sub   ' safety against cyclic layered images

        Dim flags As Integer, startOff As Integer, size As Integer
        If Not GetImageSpan(poseId, flags, startOff, size) Then Exit Sub

        Dim blob As Byte() = SliceSafe(_imagesBytes, startOff, size)
        If blob.Length < 2 Then Exit Sub

        Dim magic As UShort = BitConverter.ToUInt16(blob, 0)

        If magic <> TYPE_IMAGE_PARTS Then
            ' 'BM' bitmap
            Dim bmp As Image = TryLoadBmpFile(blob)
            If bmp IsNot Nothing Then
                ' Drawing exceptions are swallowed so one bad image does not abort the whole
                ' frame; the decoded bitmap is disposed either way.
                Try : g.DrawImage(bmp, dest) : Catch : End Try
                bmp.Dispose()
            Else
                ' Bare DIB: create BMP wrapper and draw
                bmp = TryLoadDib(blob)
                If bmp IsNot Nothing Then
                    Try : g.DrawImage(bmp, dest) : Catch : End Try
                    bmp.Dispose()
                Else
                    ' Metafile

                    Dim mf As Metafile = GetOrCreateMetafile(poseId, blob)
                    If mf Is Nothing Then Exit Sub
                    ' No color key => use the metafile directly
                    If Not ShouldApplyColorKey() Then
                        Try
                            g.DrawImage(mf, dest)
                        Catch
                        End Try
                    Else
                        ' Returned from the raster cache, which owns it; disposing it here would
                        ' break later draws of the same key.
                        Dim keyed = RasterizeMetafileWithColorKey(poseId, mf, dest.Width, dest.Height)

                        If keyed IsNot Nothing Then
                            Try
                                ' Draw the same exact rect. The keyed bitmap has the final size.
                                g.DrawImage(keyed, dest)
                            Catch
                            End Try
                        End If
                    End If
                End If
            End If

            Exit Sub
        End If

        ' layered image that acts as a container of child images
        If blob.Length < 4 Then Exit Sub
        ' Offset 0 holds the type word and offset 2 the child count; child records start at offset
        ' 4.
        Dim childCount As Integer = BitConverter.ToUInt16(blob, 2)
        Dim p As Integer = 4

        ' Stage scale mapping
        Dim outWidth As Integer = Math.Max(1, _twipsWidth)
        Dim outHeight As Integer = Math.Max(1, _twipsHeight)

        For i As Integer = 0 To childCount - 1
            ' A truncated child list stops drawing at the first incomplete record.
            If p + 10 > blob.Length Then Exit Sub
            Dim childId As Integer = BitConverter.ToUInt16(blob, p) : p += 2
            Dim dirtyLeft As Short = BitConverter.ToInt16(blob, p) : p += 2
            Dim dirtyTop As Short = BitConverter.ToInt16(blob, p) : p += 2
            Dim dirtyRight As Short = BitConverter.ToInt16(blob, p) : p += 2
            Dim dirtyBottom As Short = BitConverter.ToInt16(blob, p) : p += 2

            ' Scale into the destination rect
            Dim cx As Integer = dest.Left + CInt(dirtyLeft / outWidth * dest.Width)
            Dim cy As Integer = dest.Top + CInt(dirtyTop / outHeight * dest.Height)
            Dim cw As Integer = CInt((dirtyRight - dirtyLeft) / outWidth * dest.Width)
            Dim ch As Integer = CInt((dirtyBottom - dirtyTop) / outHeight * dest.Height)

            ' Children whose right or bottom edge is not beyond the left or top edge are skipped.
            If cw <= 0 OrElse ch <= 0 Then Continue For
            Dim subRect As New Rectangle(cx, cy, cw, ch)

            ' Recurse to child image
            DrawPoseInternal(g, childId, subRect, depth + 1)
        Next
    End Sub

    ''' <summary>
    ''' The sound's bytes run from its offset to the next one in the directory. Returns False for an
    ''' unknown id or an empty or out-of-range span, and otherwise the result of PlaySound.
    ''' asyncPlay False blocks until the sound ends.
    ''' </summary>
    Public Function PlaySoundById(ByVal soundId As Integer, Optional ByVal asyncPlay As Boolean = True) As Boolean
        If _soundsBytes Is Nothing OrElse _soundOffsets Is Nothing Then Return False
        If soundId < 0 OrElse soundId >= _soundOffsets.Length - 1 Then Return False

        Dim startOff As Integer = _soundOffsets(soundId)
        Dim endOff As Integer = _soundOffsets(soundId + 1)
        Dim size As Integer = endOff - startOff
        If size <= 0 OrElse startOff + size > _soundsBytes.Length Then Return False

        Dim blob As Byte() = SliceSafe(_soundsBytes, startOff, size) ' WAV/RIFF
        ' SND_NODEFAULT keeps the system default sound from playing when the WAV image cannot be
        ' played.
        Dim flags As UInteger = SND_MEMORY Or SND_NODEFAULT Or If(asyncPlay, SND_ASYNC, SND_SYNC)

        ' An async sound plays from the WAV image after PlaySound returns, so the image stays pinned
        ' until the next sound, which stops this one.
        Dim pin As GCHandle = GCHandle.Alloc(blob, GCHandleType.Pinned)
        Try
            Return PlaySound(blob, IntPtr.Zero, flags)
        Catch
            Return False
        Finally
            ' The old pin is freed only after the new PlaySound call has stopped the earlier
            ' sound. The new pin is kept even when the call fails.
            If _soundPin.IsAllocated Then _soundPin.Free()
            _soundPin = pin
        End Try
    End Function

    ' Load/Retrieve a Metafile for a pose
    Private Function GetOrCreateMetafile(ByVal imageId As Integer, ByVal blob As Byte()) As Metafile
        Dim cached As CachedMetafile = Nothing
        If _mfCache.TryGetValue(imageId, cached) Then Return cached.Mf

        Dim fullPath As String = Nothing
        Dim stripPath As String = Nothing

        Try
            fullPath = System.IO.Path.Combine(
            System.IO.Path.GetTempPath(),
            "act_full_" & imageId.ToString() & "_" & Guid.NewGuid().ToString("N") & ".wmf"
        )
            System.IO.File.WriteAllBytes(fullPath, blob)

            Dim mf = New Metafile(fullPath)

            _mfCache(imageId) = New CachedMetafile(fullPath, mf)
            ' Clearing the path stops the Finally block below from deleting the file the cached
            ' metafile still reads.
            fullPath = Nothing

            Return mf

        Catch
            ' Fall back to stripping the placeable header below.
        End Try

        Try
            Dim wmfBytes As Byte() = blob

            If blob.Length >= 4 Then
                Dim key As UInteger = BitConverter.ToUInt32(blob, 0)

                ' When the key does not match, the second attempt writes the same bytes again
                ' under a new name.
                If key = PLACEABLE_KEY AndAlso blob.Length > PLACEABLE_HEADER_SIZE Then
                    wmfBytes = SliceSafe(blob, PLACEABLE_HEADER_SIZE, blob.Length - PLACEABLE_HEADER_SIZE)
                End If
            End If

            stripPath = System.IO.Path.Combine(
        System.IO.Path.GetTempPath(),
        "act_strip_" & imageId.ToString() & "_" & Guid.NewGuid().ToString("N") & ".wmf"
    )
            System.IO.File.WriteAllBytes(stripPath, wmfBytes)

            Dim mf2 As New Metafile(stripPath)
            _mfCache(imageId) = New CachedMetafile(stripPath, mf2)
            stripPath = Nothing

            Return mf2

        Catch
            Return Nothing

        Finally
            ' Deletes whichever temp file was written but not handed to the cache, including the
            ' first attempt's file when only the second attempt ran.
            If fullPath IsNot Nothing Then
                Try
                    System.IO.File.Delete(fullPath)
                Catch
                End Try
            End If

            If stripPath IsNot Nothing Then
                Try
                    System.IO.File.Delete(stripPath)
                Catch
                End Try
            End If
        End Try
    End Function


    ''' <summary>
    ''' Layout: entry count word, reserved word, 6-byte DirInfo records (id, definition count, first
    ''' pointer index), then 6-byte DirPtr records (dword offset, word size). A table shorter than
    ''' its declared entries leaves both collections empty. For a duplicate id the first entry is
    ''' kept.
    ''' </summary>
    Private Sub ParseActionDirectory(ByVal animDirBytes As Byte())
        _actionInfos = New Dictionary(Of Integer, DirInfo)()
        _actionPtrs = New List(Of DirPtr)()

        If animDirBytes Is Nothing OrElse animDirBytes.Length < 4 Then Exit Sub

        Dim pos As Integer = 0
        Dim n As Integer = BitConverter.ToUInt16(animDirBytes, pos) : pos += 2 ' entry count
        pos += 2   ' reserved word

        ' The count comes from a word, at most 65535, so n * 6 cannot overflow.
        If animDirBytes.Length < 4 + n * 6 Then Exit Sub

        ' Read the DirInfo table.
        Dim infos As New List(Of DirInfo)(n)
        Dim ptrsEnd As Integer = 0

        For i As Integer = 0 To n - 1
            Dim id As Integer = BitConverter.ToUInt16(animDirBytes, pos) : pos += 2
            Dim defs As Integer = BitConverter.ToUInt16(animDirBytes, pos) : pos += 2
            Dim firstIdx As Integer = BitConverter.ToUInt16(animDirBytes, pos) : pos += 2
            Dim info As New DirInfo With {.Id = id, .Defs = defs, .FirstPtrIndex = firstIdx}
            infos.Add(info)
            ' The pointer table is read as far as any entry reaches: entries (first 0, 2
            ' definitions) and (first 2, 1 definition) need 3 pointers.
            If firstIdx + defs > ptrsEnd Then ptrsEnd = firstIdx + defs
        Next

        ' Read the DirPtr array.
        Dim ptrTableStart As Integer = 4 + n * 6 ' header word pair and DirInfo table length
        ' With 31 bytes and n = 2 the pointer table starts at byte 16, and 15 remaining bytes hold
        ' 2 complete pointers, so at most 2 are read.
        Dim maxPtrs As Integer = (animDirBytes.Length - ptrTableStart) \ 6

        ' prevents the loop from overrunning
        If ptrsEnd > maxPtrs Then ptrsEnd = maxPtrs
        If ptrsEnd < 0 Then ptrsEnd = 0

        For i As Integer = 0 To ptrsEnd - 1
            If pos + 6 > animDirBytes.Length Then Exit For
            Dim off As Integer = CInt(BitConverter.ToUInt32(animDirBytes, pos)) : pos += 4 ' offset
            Dim sz As Integer = BitConverter.ToUInt16(animDirBytes, pos) : pos += 2 ' size
            Dim pt As New DirPtr With {.Offset = off, .Size = sz}
            _actionPtrs.Add(pt)
        Next

        ' Index infos by Id for O(1) lookup
        For Each info As DirInfo In infos
            If Not _actionInfos.ContainsKey(info.Id) Then _actionInfos.Add(info.Id, info)
        Next
    End Sub

    ''' <summary>
    ''' Same layout and limits as ParseActionDirectory, with offsets relative to _phrasesBytes; an
    ''' entry count of 0 leaves both collections empty.
    ''' </summary>
    Private Sub ParsePhraseDirectory(ByVal phraseDirBytes As Byte())
        _phraseInfos = New Dictionary(Of Integer, DirInfo)()
        _phrasePtrs = New List(Of DirPtr)()

        If phraseDirBytes Is Nothing OrElse phraseDirBytes.Length < 4 Then Exit Sub

        Dim pos As Integer = 0
        Dim n As Integer = BitConverter.ToUInt16(phraseDirBytes, pos) : pos += 2 ' entry count
        pos += 2   ' reserved word

        ' Read the DirInfo table.
        If n <= 0 Then Exit Sub
        If phraseDirBytes.Length < 4 + n * 6 Then Exit Sub

        Dim infos As New List(Of DirInfo)(n)
        Dim ptrsEnd As Integer = 0

        For i As Integer = 0 To n - 1
            Dim id As Integer = BitConverter.ToUInt16(phraseDirBytes, pos) : pos += 2
            Dim defs As Integer = BitConverter.ToUInt16(phraseDirBytes, pos) : pos += 2
            Dim firstIdx As Integer = BitConverter.ToUInt16(phraseDirBytes, pos) : pos += 2
            Dim info As New DirInfo With {.Id = id, .Defs = defs, .FirstPtrIndex = firstIdx}
            infos.Add(info)
            If firstIdx + defs > ptrsEnd Then ptrsEnd = firstIdx + defs
        Next

        ' Read the DirPtr array.
        Dim ptrTableStart As Integer = 4 + n * 6
        Dim maxPtrs As Integer = (phraseDirBytes.Length - ptrTableStart) \ 6

        If ptrsEnd > maxPtrs Then ptrsEnd = maxPtrs
        If ptrsEnd < 0 Then ptrsEnd = 0

        For i As Integer = 0 To ptrsEnd - 1
            If pos + 6 > phraseDirBytes.Length Then Exit For
            Dim off As Integer = CInt(BitConverter.ToUInt32(phraseDirBytes, pos)) : pos += 4
            Dim sz As Integer = BitConverter.ToUInt16(phraseDirBytes, pos) : pos += 2
            Dim pt As New DirPtr With {.Offset = off, .Size = sz}
            _phrasePtrs.Add(pt)
        Next

        ' Index by Id for O(1) lookup
        For Each info As DirInfo In infos
            If Not _phraseInfos.ContainsKey(info.Id) Then _phraseInfos.Add(info.Id, info)
        Next
    End Sub


    '=========================
    ' Slicing & safe reads
    '=========================
    Private Shared Function ParseOffsetDirectoryPermissive(dirBytes As Byte(), dataLen As Integer) As Integer()
        If dirBytes Is Nothing OrElse dirBytes.Length < 8 OrElse (dirBytes.Length Mod 4) <> 0 Then Return Nothing

        Dim count As Integer = dirBytes.Length \ 4
        Dim offsets As Integer() = New Integer(count - 1) {}

        For i As Integer = 0 To count - 1
            Dim v As UInteger = BitConverter.ToUInt32(dirBytes, i * 4)
            offsets(i) = CInt(v And OFFSET_MASK_30) ' mask to remove any flag bits
        Next

        ' Validate offsets: must be non-negative and non-decreasing.
        Dim prev As Integer = -1
        For i As Integer = 0 To offsets.Length - 1
            If offsets(i) < 0 OrElse offsets(i) < prev Then Return Nothing
            prev = offsets(i)
        Next

        ' Accept a directory that lacks the terminating end offset.
        Dim endOff As Integer = offsets(offsets.Length - 1)

        If endOff = dataLen Then
            ' Offsets already match
            Return offsets

        ElseIf endOff < dataLen Then
            ' Append the end offset
            Dim fixed As Integer() = New Integer(offsets.Length) {}
            Buffer.BlockCopy(offsets, 0, fixed, 0, offsets.Length * 4)
            fixed(fixed.Length - 1) = dataLen
            Return fixed

        Else
            ' endOff > dataLen => truly invalid
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Used here only with a count of 0, which checks that an offset lies within 0..Length.
    ''' </summary>
    Private Shared Function IsRangeValid(src As Byte(), offset As Integer, count As Integer) As Boolean
        If src Is Nothing Then Return False
        If offset < 0 OrElse offset > src.Length Then Return False
        If count < 0 Then Return False
        If offset + count > src.Length Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Always returns a new array, never Nothing. A range running past the end is clamped: 10 bytes
    ''' with offset 8 and count 5 give 2 bytes. An offset equal to the length gives an empty array.
    ''' </summary>
    Private Shared Function SliceSafe(src As Byte(), offset As Integer, count As Integer) As Byte()
        If src Is Nothing Then Return New Byte(-1) {}
        If count <= 0 Then Return New Byte(-1) {}
        If offset < 0 OrElse offset > src.Length Then Return New Byte(-1) {}

        If offset + count > src.Length Then
            count = src.Length - offset ' clamp
        End If

        If count <= 0 Then Return New Byte(-1) {}

        Dim outp As Byte() = New Byte(count - 1) {}
        Buffer.BlockCopy(src, offset, outp, 0, count)
        Return outp

    End Function

    ''' <summary>
    ''' Returns 0 instead of throwing past the end of the actor bytes, so a truncated header fails
    ''' the later magic and offset checks. It reads the same absolute positions as ReadU16AbsSafe.
    ''' </summary>
    Private Function ReadU16Safe(ByVal pos As Integer) As UShort
        If _actorBytes Is Nothing OrElse pos < 0 OrElse pos + 2 > _actorBytes.Length Then Return 0
        Return BitConverter.ToUInt16(_actorBytes, pos)
    End Function

    Private Function ReadU32Safe(ByVal pos As Integer) As UInteger
        If _actorBytes Is Nothing OrElse pos < 0 OrElse pos + 4 > _actorBytes.Length Then Return 0UI
        Return BitConverter.ToUInt32(_actorBytes, pos)
    End Function

    ' Absolute-position (byte offset) readers
    ' Returns 0 on bounds error.
    Private Function ReadU16AbsSafe(ByVal absPos As Integer) As UShort
        If _actorBytes Is Nothing OrElse absPos < 0 OrElse absPos + 2 > _actorBytes.Length Then Return 0
        Return BitConverter.ToUInt16(_actorBytes, absPos)
    End Function

    Private Function ReadU32AbsSafe(ByVal absPos As Integer) As UInteger
        If _actorBytes Is Nothing OrElse absPos < 0 OrElse absPos + 4 > _actorBytes.Length Then Return 0UI
        Return BitConverter.ToUInt32(_actorBytes, absPos)
    End Function

    Private Function ReadS16AbsSafe(ByVal absPos As Integer) As Short
        If _actorBytes Is Nothing OrElse absPos < 0 OrElse absPos + 2 > _actorBytes.Length Then Return 0
        Return BitConverter.ToInt16(_actorBytes, absPos)
    End Function

    '=========================
    ' DIB/BMP/META handling
    '=========================

    ' Try to interpret a DIB blob (header-first) as a managed Bitmap.
    ' We wrap the DIB in a minimal BMP file (14-byte BITMAPFILEHEADER) and
    ' delegate to Image.FromStream.
    Private Function TryLoadDib(ByVal dib As Byte()) As Image
        ' Only blobs starting with one of the listed header sizes are tried; anything else falls
        ' through to the metafile path in DrawPoseInternal.
        If dib Is Nothing OrElse dib.Length < 16 Then Return Nothing

        Dim size As Integer = BitConverter.ToInt32(dib, 0)
        Select Case size
            Case 12, 40, 52, 56, 108, 124 ' BITMAPCOREHEADER, BITMAPINFOHEADER, V2, V3, V4, V5
                ' supported
            Case Else
                Return Nothing
        End Select

        Try
            Dim bmpLike As Byte() = WrapDibToBmp(dib)
            If bmpLike Is Nothing Then Return Nothing
            Using ms As New MemoryStream(bmpLike, writable:=False)
                Using img As Image = Image.FromStream(ms)
                    ' Materialize so the memory stream can be closed.
                    Dim bmp As New Bitmap(img)
                    If Not _transparencyColor.IsEmpty Then
                        ' ApplyColorKeyAlphaInPlace leaves any bitmap that is not 32bpp ARGB
                        ' unchanged.
                        ApplyColorKeyAlphaInPlace(bmp, _transparencyColor, _transparencyTolerance)
                    End If
                    Return bmp
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ' Wraps a DIB (header+info+bits) into a minimal BMP (file header 14 bytes),
    ' calculating bfOffBits including any color table size.
    Private Function WrapDibToBmp(ByVal dib As Byte()) As Byte()
        If dib Is Nothing OrElse dib.Length < 16 Then Return Nothing

        Dim size As Integer = BitConverter.ToInt32(dib, 0)
        Dim planes As Integer
        Dim bpp As Integer
        Dim clrUsed As Integer = 0

        If size = 12 Then
            ' Core header: planes=WORD @8, bpp=WORD @10
            planes = BitConverter.ToUInt16(dib, 8)
            bpp = BitConverter.ToUInt16(dib, 10)
        Else
            ' Info/V2/V3/V4/V5: planes=WORD @12, bpp=WORD @14, clrUsed @32 (maybe)
            planes = BitConverter.ToUInt16(dib, 12)
            bpp = BitConverter.ToUInt16(dib, 14)
            If dib.Length >= 36 Then clrUsed = BitConverter.ToInt32(dib, 32)
        End If

        If planes <> 1 Then Return Nothing                  ' planes must be 1
        If bpp <> 1 AndAlso bpp <> 4 AndAlso bpp <> 8 AndAlso _
           bpp <> 16 AndAlso bpp <> 24 AndAlso bpp <> 32 Then Return Nothing

        ' Palette entries used (only for <=8bpp).
        Dim colors As Integer = 0
        If bpp <= 8 Then
            ' A used-color count of 0 means a full palette of 2^bpp entries.
            colors = If(clrUsed > 0, clrUsed, (1 << bpp))
        End If

        ' Palette entry size depends on variant:
        ' CORE: RGBTRIPLE (3 bytes); non-core: RGBQUAD (4 bytes)
        Dim palEntrySize As Integer = 0
        If bpp <= 8 Then palEntrySize = If(size = 12, 3 * colors, 4 * colors)

        Const fileHdr As Integer = 14
        Dim bfOffBits As Integer = fileHdr + size + palEntrySize
        ' The file is the 14-byte file header followed by the DIB bytes unchanged.
        Dim totalLen As Integer = fileHdr + dib.Length

        Dim outp As Byte() = New Byte(totalLen - 1) {}

        ' 'BM' signature
        outp(0) = &H42 : outp(1) = &H4D
        Buffer.BlockCopy(BitConverter.GetBytes(totalLen), 0, outp, 2, 4)        ' bfSize
        ' bfReserved stays 0
        Buffer.BlockCopy(BitConverter.GetBytes(bfOffBits), 0, outp, 10, 4)      ' bfOffBits

        Buffer.BlockCopy(dib, 0, outp, fileHdr, dib.Length)

        Return outp

    End Function

    ' Loads a complete BMP file and converts it to 32bpp ARGB.
    Private Function TryLoadBmpFile(ByVal blob As Byte()) As Image
        ' Requires the 'BM' signature and at least a file header plus a 40-byte info header (0x36
        ' bytes).
        If blob Is Nothing OrElse blob.Length < &H36 Then Return Nothing
        If blob(0) <> &H42 OrElse blob(1) <> &H4D Then Return Nothing

        Try
            Using ms As New MemoryStream(blob, writable:=False)

                Using img As Image = Image.FromStream(ms)
                    ' Converted to 32bpp ARGB so the color key can set per-pixel alpha.
                    Dim bmp As Bitmap = To32bppArgb(img)

                    If Not _transparencyColor.IsEmpty Then
                        ApplyColorKeyAlphaInPlace(bmp, _transparencyColor, _transparencyTolerance)
                    End If

                    Return bmp
                End Using
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    '=========================
    ' Offset directories parsing / offsets & masks
    '=========================
    ' Offsets are little-endian DWORDs; the top two bits are flags; the low 30 bits are an offset.
    ' Valid offset directories end with the terminating end offset (i.e. data length).
    Private Shared Function ParseOffsetDirectoryStrictRaw(dirBytes As Byte(), dataLen As Integer, name As String) As UInteger()
        If dirBytes Is Nothing OrElse dirBytes.Length < 8 OrElse (dirBytes.Length Mod 4) <> 0 Then
            Throw New InvalidDataException(name & " not DWORD aligned / too small.")
        End If
        Dim count As Integer = dirBytes.Length \ 4
        Dim raw As UInteger() = New UInteger(count - 1) {}

        For i As Integer = 0 To count - 1
            raw(i) = BitConverter.ToUInt32(dirBytes, i * 4)
        Next

        ' Strict validation: the LAST entry must equal dataLen
        Dim endOff As Integer = CInt(raw(raw.Length - 1) And OFFSET_MASK_30)

        If endOff <> dataLen Then
            Throw New InvalidDataException(name & " end offset does not match data size.")
        End If

        Return raw
    End Function

    ' Mask that removes the two flag bits from a directory entry.
    Private Const OFFSET_MASK_30 As UInteger = &H3FFFFFFFUI     ' 0x3FFFFFFF


    ' Given an image index from 0 to N, return (flags, startOff, size) from raw directory
    Private Function GetImageSpan(imageId As Integer, ByRef flags As Integer, ByRef startOff As Integer, ByRef size As Integer) As Boolean
        flags = 0 : startOff = 0 : size = 0
        If _imagesBytes Is Nothing OrElse _imageDirRaw Is Nothing Then Return False
        If imageId < 0 OrElse imageId >= (_imageDirRaw.Length - 1) Then Return False

        Dim raw As UInteger = _imageDirRaw(imageId)
        flags = CInt(raw >> 30)
        Dim start As Integer = CInt(raw And OFFSET_MASK_30)
        If start < 0 OrElse start > _imagesBytes.Length Then Return False

        ' Compute length to next START (skip aliases).
        Dim j As Integer = imageId + 1
        While j < _imageDirRaw.Length AndAlso (CInt(_imageDirRaw(j) And OFFSET_MASK_30) = start)
            j += 1
        End While
        ' When every later entry has the same start, the image runs to the end of the image data.
        Dim nextStart As Integer = If(j < _imageDirRaw.Length, CInt(_imageDirRaw(j) And OFFSET_MASK_30), _imagesBytes.Length)
        Dim length As Integer = nextStart - start
        If length <= 0 OrElse start + length > _imagesBytes.Length Then Return False
        startOff = start
        size = length
        Return True
    End Function

    ''' <summary>
    ''' Releases rasters, stops playback, removes the tick handler and disposes the timer, disposes
    ''' cached metafiles (deleting their temp files), then resets all parsed data. IdleEndPose
    ''' settings, AutoIdleEnabled and the transparency settings are not touched, so they carry over
    ''' to the next load.
    ''' </summary>
    Public Sub Clear()
        ClearRasterCache()
        StopAutoPlayback()
        If _autoTimer IsNot Nothing Then
            RemoveHandler _autoTimer.Tick, AddressOf AutoTick
            _autoTimer.Dispose()
            _autoTimer = Nothing
        End If

        For Each cm As CachedMetafile In _mfCache.Values
            cm.Dispose()
        Next
        _mfCache.Clear()

        _actorBytes = Nothing
        _imagesBytes = Nothing
        _imageDirRaw = Nothing
        _soundsBytes = Nothing
        _soundOffsets = Nothing
        _animsBytes = Nothing
        _actionInfos = Nothing
        _actionPtrs = Nothing
        _phrasesBytes = Nothing
        _phraseInfos = Nothing
        _phrasePtrs = Nothing
        _twipsWidth = 0
        _twipsHeight = 0
        _pixelWidth = 0
        _pixelHeight = 0
        _imageShow = 0
        _actionDefault = 0

        _currentPoseId = -1
        _isHidden = False
        _pendingActions.Clear()

        _characterName = ""
        _characterDescription = ""
        _containerVersionMajor = 0
        _containerVersionMinor = 0
        _actorHeaderVersion = 0
        _pickMePhraseId = -1
        _pickMeCache = Nothing

    End Sub

    ''' <summary>
    ''' Only calls Clear, so the instance can still be loaded again afterwards.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Clear()
    End Sub

    ' transparency settings: color key
    Public Property TransparencyColor() As Color
        Get
            Return _transparencyColor
        End Get
        Set(value As Color)
            _transparencyColor = value
        End Set
    End Property
    ''' <summary>
    ''' Color.Empty turns color keying off. Changing this does not clear the raster cache, but the
    ''' cache key includes the color, so new settings get new entries.
    ''' </summary>
    Private _transparencyColor As Color = Color.Empty

    Public Property TransparencyTolerance() As Byte
        Get
            Return _transparencyTolerance
        End Get
        Set(value As Byte)
            _transparencyTolerance = value
        End Set
    End Property
    ''' <summary>
    ''' Allowed difference per channel; 0 demands an exact match.
    ''' </summary>
    Private _transparencyTolerance As Byte = 0

    ' render cache
    Private ReadOnly _rasterCache As New Dictionary(Of String, Bitmap)

    Public Sub InvalidateRenderCache()
        ClearRasterCache()
    End Sub

    Private Sub ClearRasterCache()
        For Each bmp In _rasterCache.Values
            Try
                bmp.Dispose()
            Catch
            End Try
        Next
        _rasterCache.Clear()
    End Sub

    Private Function ShouldApplyColorKey() As Boolean
        Return Not _transparencyColor.IsEmpty
    End Function

    ' Returns a pre-keyed Bitmap for this (image,size,color,tol) or Nothing.
    Private Function RasterizeMetafileWithColorKey(imageId As Integer,
                                               mf As Metafile,
                                               w As Integer, h As Integer) As Bitmap
        If mf Is Nothing OrElse w <= 0 OrElse h <= 0 Then Return Nothing

        ' cache key
        Dim key As Color = _transparencyColor
        Dim tol As Integer = _transparencyTolerance
        Dim cacheKey As String = "mf|" & imageId.ToString() & "|" & w.ToString() & "x" & h.ToString() &
                             "|" & key.ToArgb().ToString() & "|" & tol.ToString()

        Dim cached As Bitmap = Nothing
        If _rasterCache.TryGetValue(cacheKey, cached) Then
            Return cached
        End If

        ' Rasterize ONCE at final size, NN, no smoothing.
        Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)

        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(key)
            g.InterpolationMode = InterpolationMode.NearestNeighbor
            g.PixelOffsetMode = PixelOffsetMode.Half
            g.SmoothingMode = SmoothingMode.None
            Try
                g.DrawImage(mf, New Rectangle(0, 0, w, h))
            Catch
                bmp.Dispose()
                Return Nothing
            End Try
        End Using

        ApplyColorKeyAlphaInPlace(bmp, key, tol)
        _rasterCache(cacheKey) = bmp
        Return bmp
    End Function

    ' Set Alpha = 0 for pixels near the key color; 255 for others.
    Private Sub ApplyColorKeyAlphaInPlace(bmp As Bitmap, key As Color, tolerance As Integer)
        If bmp Is Nothing Then Exit Sub
        If bmp.PixelFormat <> PixelFormat.Format32bppArgb Then Exit Sub
        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bd As BitmapData = Nothing
        Try
            bd = bmp.LockBits(rect, ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
            Dim R As Integer = key.R
            Dim G As Integer = key.G
            Dim B As Integer = key.B
            Dim stride As Integer = bd.Stride
            Dim scan0 As IntPtr = bd.Scan0
            Dim byteCount As Integer = stride * bmp.Height
            Dim buf As Byte() = New Byte(byteCount - 1) {}
            Marshal.Copy(scan0, buf, 0, byteCount)
            For y = 0 To bmp.Height - 1
                Dim row As Integer = y * stride
                For x = 0 To bmp.Width - 1
                    Dim p As Integer = row + (x * 4)
                    Dim b8 As Integer = buf(p + 0)
                    Dim g8 As Integer = buf(p + 1)
                    Dim r8 As Integer = buf(p + 2)
                    Dim match As Boolean
                    If tolerance <= 0 Then
                        match = (r8 = R AndAlso g8 = G AndAlso b8 = B)
                    Else
                        match = (Math.Abs(r8 - R) <= tolerance AndAlso
                             Math.Abs(g8 - G) <= tolerance AndAlso
                             Math.Abs(b8 - B) <= tolerance)
                    End If
                    buf(p + 3) = If(match, CByte(0), CByte(255))
                Next
            Next
            Marshal.Copy(buf, 0, scan0, byteCount)
        Catch
        Finally
            Try
                If bd IsNot Nothing Then bmp.UnlockBits(bd)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' SourceCopy copies the source alpha instead of blending it over the cleared bitmap.
    ''' </summary>
    Private Function To32bppArgb(src As Image) As Bitmap
        Dim outBmp As New Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(outBmp)
            g.CompositingMode = CompositingMode.SourceCopy
            g.DrawImage(src, 0, 0, src.Width, src.Height)
        End Using
        Return outBmp
    End Function


    '=========================
    ' Phrase / Pick me text functionality
    '=========================

    Private Const SPT_PHRASE As Integer = 1
    Private Const SPT_PHRASE_PC As Integer = 2
    Private Const SPT_PHRASE_USER As Integer = 3       ' Personalized phrase
    Private Const SPT_ESCAPE As Integer = 9

    ' Expand the token sequences and return a string
    Private Function ExpandSpTokensToString(blob As Byte(), depth As Integer) As String
        If blob Is Nothing Then Return ""
        If depth > 10 Then Return ""

        Dim sb As New StringBuilder()
        Dim i As Integer = 0

        While i < blob.Length
            Dim tok As Integer = blob(i)

            ' Tokens 1..31 are followed by a WORD length (including the 3-byte token header).
            If tok >= 1 AndAlso tok <= 31 Then
                ' The length word occupies the two bytes after the token, so both must lie inside
                ' the blob.
                If i + 2 >= blob.Length Then
                    Exit While
                End If

                Dim len As Integer = BitConverter.ToUInt16(blob, i + 1)

                ' A length below 3 would not move past the token header, so only one byte is
                ' skipped.
                If len < 3 Then
                    ' Could get stuck forever
                    i += 1
                    Continue While
                End If

                ' A token running past the end stops expansion and returns the text gathered so
                ' far.
                If i + len > blob.Length Then
                    Exit While
                End If

                ' [0] = token, [1..2] = len, then 'len-3' bytes of payload.
                Dim dataPos As Integer = i + 3
                Dim dataLen As Integer = len - 3

                Select Case tok
                    Case SPT_PHRASE, SPT_PHRASE_PC, SPT_PHRASE_USER
                        If dataLen >= 2 Then
                            Dim varPhraseId As Integer = BitConverter.ToUInt16(blob, dataPos)
                            ' Always uses definition 0 of the referenced phrase, one level deeper.
                            Dim varText As String = TryGetPhraseStringDef(varPhraseId, 0, True, depth + 1)
                            If varText Is Nothing Then varText = ""
                            sb.Append(varText)
                        End If

                    Case SPT_ESCAPE
                        If dataLen >= 1 Then
                            sb.Append(ChrW(blob(dataPos)))
                        End If

                    Case Else
                        ' Ignore other tokens for text purposes.
                End Select

                i += len

            Else
                If tok <> 0 Then sb.Append(ChrW(tok))
                i += 1
            End If
        End While

        Return sb.ToString()
    End Function

    '=========================
    ' Pick me phrase detection
    '=========================

    ' Expose which phrase was detected as the PickMe phrase.
    Public ReadOnly Property PickMePhraseId As Integer
        Get
            Return _pickMePhraseId
        End Get
    End Property
    Private _pickMePhraseId As Integer = -1

    ''' <summary>
    ''' Detects and expands the phrase on first read after a load. When detection fails the cache
    ''' becomes an empty array, so detection is not repeated until LoadFromBytes or Clear resets it.
    ''' </summary>
    Public ReadOnly Property PickMePhrases As String()
        Get
            If _pickMeCache Is Nothing Then
                If _pickMePhraseId < 0 Then
                    _pickMePhraseId = DetectPickMePhraseId()
                End If

                If _pickMePhraseId >= 0 Then
                    _pickMeCache = GetPhraseVariants(_pickMePhraseId)
                Else
                    _pickMeCache = New String() {}
                End If
            End If

            Return _pickMeCache
        End Get
    End Property
    Private _pickMeCache As String() = Nothing

    ''' <summary>
    ''' Scores every phrase that has definitions and keeps the highest; ties keep the earlier phrase
    ''' because the comparison is strict. A best score of 0 or less gives -1.
    ''' </summary>
    Private Function DetectPickMePhraseId() As Integer
        ' Return -1 if not reliably detected.
        If _phraseInfos Is Nothing OrElse _phrasePtrs Is Nothing OrElse _phrasesBytes Is Nothing Then Return -1

        Dim keywords As String() = New String() {
        "just a moment", "one moment", "please wait", "please stand by", "stand by",
        "hang on", "hold on", "won't take long", "this won't take long",
        "sorry to keep you waiting", "keep you waiting", "i'll be done", "be done in",
        "searching", "looking for", "finding",
        "i'll take care of it", "ready",
        "oh, hi", "greetings", "just click me", "click me", "tip of the day",
        "here's a tip", "suggestion", "try this"
    }

        Dim bestId As Integer = -1
        Dim bestScore As Integer = Integer.MinValue

        For Each kv In _phraseInfos
            Dim id As Integer = kv.Key
            If kv.Value.Defs <= 0 Then Continue For

            Dim vars As String() = GetPhraseVariants(id)
            If vars Is Nothing OrElse vars.Length = 0 Then Continue For

            Dim score As Integer = ScorePickMeCandidate(vars, keywords)
            If score > bestScore Then
                bestScore = score
                bestId = id
            End If
        Next

        If bestScore <= 0 Then Return -1
        Return bestId
    End Function

    ''' <summary>
    ''' ["Just a moment...", "Please wait"] scores 8 for two variants; the first adds 2 for length,
    ''' 6 for "just a moment" and 1 for "..."; the second, 11 characters, adds 6 for "please wait"
    ''' and 2 for the "please " prefix; two keyword hits add 10. The total is 35, with an average
    ''' length of 13. Overlapping keywords such as "please stand by" and "stand by" each add their
    ''' 6.
    ''' </summary>
    Private Function ScorePickMeCandidate(vars As String(), keywords As String()) As Integer
        If vars Is Nothing OrElse vars.Length = 0 Then Return Integer.MinValue
        Dim score As Integer = 0

        ' "Pick me" phrases should typically have many variants.
        If vars.Length >= 2 Then score += 8
        If vars.Length >= 3 Then score += 4

        Dim totalLen As Integer = 0
        Dim keywordHits As Integer = 0
        For Each v In vars
            If String.IsNullOrEmpty(v) Then Continue For
            Dim s As String = v.Trim()
            If s.Length = 0 Then Continue For

            totalLen += s.Length

            ' Long text typically means longer spoken content
            If s.Length > 220 Then
                score -= 6
            ElseIf s.Length >= 12 AndAlso s.Length <= 140 Then
                score += 2
            End If

            ' Keyword scoring (waiting / greeting phrases)
            Dim low As String = s.ToLowerInvariant()
            For Each k In keywords
                If low.IndexOf(k) >= 0 Then
                    score += 6
                    keywordHits += 1
                End If
            Next

            ' Light bonuses for very common filler punctuation
            If low.IndexOf("...") >= 0 Then score += 1
            If low.StartsWith("please ") Then score += 2
            If low.EndsWith("?") Then score += 1
        Next

        ' Reward any keyword hit.
        If keywordHits > 0 Then score += 10

        ' Penalize long average variant length
        Dim avgLen As Integer = totalLen \ Math.Max(1, vars.Length)
        If avgLen > 180 Then score -= 10

        Return score
    End Function

    ' Retrieve phrase defs (variants) for a phrase. Not all phrases have more than one def.
    Public Function GetPhraseVariants(phraseId As Integer) As String()
        If _phraseInfos Is Nothing OrElse _phrasePtrs Is Nothing OrElse _phrasesBytes Is Nothing Then Return New String(-1) {}

        Dim dir As DirInfo
        If Not _phraseInfos.TryGetValue(phraseId, dir) Then Return New String(-1) {}
        If dir.Defs <= 0 Then Return New String(-1) {}

        Dim outp As New List(Of String)()

        For i As Integer = 0 To dir.Defs - 1
            Dim s As String = TryGetPhraseStringDef(phraseId, i, True)

            If s IsNot Nothing Then
                s = s.Trim()

                If s.Length > 0 Then outp.Add(s)
            End If
        Next
        Return outp.ToArray()
    End Function

    ' Expand a def's tokens and return a string
    Private Function TryGetPhraseStringDef(phraseId As Integer,
                                       defIndex As Integer,
                                       expandTokens As Boolean,
                                       Optional depth As Integer = 0) As String
        If _phraseInfos Is Nothing OrElse _phrasePtrs Is Nothing OrElse _phrasesBytes Is Nothing Then Return ""

        Dim dir As DirInfo
        If Not _phraseInfos.TryGetValue(phraseId, dir) Then Return ""
        If dir.Defs <= 0 Then Return ""
        If defIndex < 0 OrElse defIndex >= dir.Defs Then Return ""

        Dim ptrIdx As Integer = dir.FirstPtrIndex + defIndex
        If ptrIdx < 0 OrElse ptrIdx >= _phrasePtrs.Count Then Return ""

        Dim pt As DirPtr = _phrasePtrs(ptrIdx)
        If pt.Offset < 0 OrElse pt.Offset + pt.Size > _phrasesBytes.Length Then Return ""

        Dim raw As Byte() = SliceSafe(_phrasesBytes, pt.Offset, pt.Size)
        If raw Is Nothing OrElse raw.Length = 0 Then Return ""

        If expandTokens Then
            Return ExpandSpTokensToString(raw, depth)
        End If

        ' Raw ASCII definition
        Dim s As String = ""
        Try
            s = System.Text.Encoding.ASCII.GetString(raw)
        Catch
            s = ""
        End Try

        s = s.Replace(ChrW(0), "").Trim()
        Return s

    End Function

    ' Default pixel size of the character
    Public ReadOnly Property PixelWidth As Integer
        Get
            Return _pixelWidth
        End Get
    End Property

    Public ReadOnly Property PixelHeight As Integer
        Get
            Return _pixelHeight
        End Get
    End Property

    ' PickMe phrase variants, joined for display.
    Public ReadOnly Property PickMePhrasesJoined As String
        Get
            Dim arr As String() = PickMePhrases

            If arr Is Nothing OrElse arr.Length = 0 Then Return ""
            Return String.Join(" | ", arr)
        End Get
    End Property

    '=========================
    ' Nested types
    '=========================

    Public Structure ActEvent
        Public Type As Kind
        Public PoseId As Integer
        Public DelayMs As Integer
        Public SoundId As Integer

        Public Shared Function Pose(poseId As Integer, delayMs As Integer) As ActEvent
            Return New ActEvent() With {.Type = Kind.Pose, .PoseId = poseId, .DelayMs = delayMs}
        End Function

        Public Shared Function Sound(soundId As Integer) As ActEvent
            Return New ActEvent() With {.Type = Kind.Sound, .SoundId = soundId}
        End Function

        Public Shared Function EndOfAnim() As ActEvent
            Return New ActEvent() With {.Type = Kind.EndOfAnim}
        End Function

        Public Enum Kind As Integer
            Pose = 0
            Sound = 1
            EndOfAnim = 2
        End Enum
    End Structure

    ''' <summary>
    ''' Defs consecutive DirPtr records starting at FirstPtrIndex hold this entry's definitions.
    ''' </summary>
    Private Structure DirInfo
        Public Id As Integer
        Public Defs As Integer
        Public FirstPtrIndex As Integer
    End Structure

    ''' <summary>
    ''' Offset from the start of the part's byte array; Size in bytes, read from a word.
    ''' </summary>
    Private Structure DirPtr
        Public Offset As Integer
        Public Size As Integer
    End Structure

End Class
