''' <summary>
''' One note or rest of the score; colNotes holds one object per note. The indexed properties read
''' note Index of colNotes, so cNote.Voice(i) and CType(colNotes(i), clsNotes).Voice(i) are the same.
''' </summary>
Public Class clsNotes
    ''' <summary>
    ''' Each field is read and written only through the indexed properties below, and those reach
    ''' the field of note Index in colNotes rather than of this object, so the values that count are
    ''' those of the objects stored in colNotes.
    ''' </summary>
    Private mVoice As Short
    Private mArea As Integer
    ''' <summary>
    ''' 0 marks a rest: HalfNote gives it no sign, playback leaves its voice silent and the
    ''' indicator shows "-" for it.
    ''' </summary>
    Private mPitchNumber As Short
    ''' <summary>
    ''' Staff position; NaturalPitchNumber of it is the unaltered pitch, so PitchNumber minus that
    ''' is the note's alteration, for example 1 for a raised natural and -2 for a double flat.
    ''' </summary>
    Private mPosition As Short
    Private mLinkValue As Integer
    Private mSteps As Integer
    Private mLocationX As Single
    Private mLocationY As Single
    ''' <summary>
    ''' Set for every enabled note when the Freeze button fixes a new exercise's given part.
    ''' </summary>
    Private mLocked As Boolean
    ''' <summary>
    ''' Enabled and Visible start True for a new note.
    ''' </summary>
    Private mEnabled As Boolean = True
    Private mVisible As Boolean = True
    ''' <summary>
    ''' Number shared by the two tied notes, 0 for none; Tie.Delete sets it back to 0, and playback
    ''' holds a note whose number matches the tie already sounding in its voice.
    ''' </summary>
    Private mTieIndex As Integer
    ''' <summary>
    ''' Position in colSharpFlat of the sign this note carries, 0 for none; HalfInterval sets it to
    ''' colSharpFlat.Count right after adding a sign, so it points at that new sign.
    ''' </summary>
    Private mLinkItem As Integer
    ''' <summary>
    ''' Position in colSharpFlat of a sign this note takes from elsewhere; when it is above 0,
    ''' HalfInterval uses that sign's UpDown in place of the key's alteration to decide whether a
    ''' new sign is needed, and the indicator names the note by it when LinkItem is 0.
    ''' </summary>
    Private mLinkOther As Integer

    ''' <summary>
    ''' Index picks the note in colNotes, whose loops in the program run from 1 to Count; an index
    ''' out of range, or an item that is not a clsNotes, fails in the lookup or the cast.
    ''' </summary>
    Public Property Voice(ByVal Index As Integer) As Short
        Get
            Return CType(colNotes(Index), clsNotes).mVoice
        End Get
        Set(ByVal value As Short)
            CType(colNotes(Index), clsNotes).mVoice = value
        End Set
    End Property

    Public Property Area(ByVal Index As Integer) As Integer
        Get
            Return CType(colNotes(Index), clsNotes).mArea
        End Get
        Set(ByVal value As Integer)
            CType(colNotes(Index), clsNotes).mArea = value
        End Set
    End Property

    Public Property PitchNumber(ByVal Index As Integer) As Short
        Get
            Return CType(colNotes(Index), clsNotes).mPitchNumber
        End Get
        Set(ByVal value As Short)
            CType(colNotes(Index), clsNotes).mPitchNumber = value
        End Set
    End Property

    Public Property Position(ByVal Index As Integer) As Short
        Get
            Return CType(colNotes(Index), clsNotes).mPosition
        End Get
        Set(ByVal value As Short)
            CType(colNotes(Index), clsNotes).mPosition = value
        End Set
    End Property

    Public Property LinkValue(ByVal Index As Integer) As Integer
        Get
            Return CType(colNotes(Index), clsNotes).mLinkValue
        End Get
        Set(ByVal value As Integer)
            CType(colNotes(Index), clsNotes).mLinkValue = value
        End Set
    End Property

    Public Property Steps(ByVal Index As Integer) As Integer
        Get
            Return CType(colNotes(Index), clsNotes).mSteps
        End Get
        Set(ByVal value As Integer)
            CType(colNotes(Index), clsNotes).mSteps = value
        End Set
    End Property

    Public Property LocationX(ByVal Index As Integer) As Single
        Get
            Return CType(colNotes(Index), clsNotes).mLocationX
        End Get
        Set(ByVal value As Single)
            CType(colNotes(Index), clsNotes).mLocationX = value
        End Set
    End Property

    Public Property LocationY(ByVal Index As Integer) As Single
        Get
            Return CType(colNotes(Index), clsNotes).mLocationY
        End Get
        Set(ByVal value As Single)
            CType(colNotes(Index), clsNotes).mLocationY = value
        End Set
    End Property

    Public Property Locked(ByVal Index As Integer) As Boolean
        Get
            Return CType(colNotes(Index), clsNotes).mLocked
        End Get
        Set(ByVal value As Boolean)
            CType(colNotes(Index), clsNotes).mLocked = value
        End Set
    End Property

    Public Property Enabled(ByVal Index As Integer) As Boolean
        Get
            Return CType(colNotes(Index), clsNotes).mEnabled
        End Get
        Set(ByVal value As Boolean)
            CType(colNotes(Index), clsNotes).mEnabled = value
        End Set
    End Property

    Public Property Visible(ByVal Index As Integer) As Boolean
        Get
            Return CType(colNotes(Index), clsNotes).mVisible
        End Get
        Set(ByVal value As Boolean)
            CType(colNotes(Index), clsNotes).mVisible = value
        End Set
    End Property

    Public Property TieIndex(ByVal Index As Integer) As Integer
        Get
            Return CType(colNotes(Index), clsNotes).mTieIndex
        End Get
        Set(ByVal value As Integer)
            CType(colNotes(Index), clsNotes).mTieIndex = value
        End Set
    End Property

    Public Property LinkItem(ByVal Index As Integer) As Integer
        Get
            Return CType(colNotes(Index), clsNotes).mLinkItem
        End Get
        Set(ByVal value As Integer)
            CType(colNotes(Index), clsNotes).mLinkItem = value
        End Set
    End Property

    Public Property LinkOther(ByVal Index As Integer) As Integer
        Get
            Return CType(colNotes(Index), clsNotes).mLinkOther
        End Get
        Set(ByVal value As Integer)
            CType(colNotes(Index), clsNotes).mLinkOther = value
        End Set
    End Property
End Class
