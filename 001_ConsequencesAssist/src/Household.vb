Imports LifeSimGIS
''' <summary>
''' One simulated household. Each step it either tries to hear a broadcast or, once warned, may pass
''' the warning to one random other household.
''' </summary>
Public Class Household
    ''''''' effectively this represents a household........
    ''''''' the way it is set right now, it is assuming people represent one agent, should have more ability to set
    ''''''' this sort of switched. 

    Private _NumberofPeople As Integer
    ''' <summary>
    ''' Shared by every instance, so the last Community constructed sets it for all households.
    ''' </summary>
    Private Shared _TotalNumberOfHouseholds As Integer
    Private _structureindex As Integer
    Private _householdindex As Integer
    ''' <summary>
    ''' Parallel to _IndirectFactors: entry i of each comes from the same broadcast system, and
    ''' WarnByBroadcast relies on the matching positions.
    ''' </summary>
    Private _BroadcastFactors As List(Of Double)
    Private _IndirectFactors As List(Of Double)
    ''' <summary>
    ''' The entry RemoveBroadcastFactor took out last, and where it stood.
    ''' </summary>
    Private _RemovedBroadcastFactor As Double
    Private _RemovedBroadcastIndex As Integer
    ''' <summary>
    ''' Chance per step of passing the warning on, taken from how this household was warned.
    ''' </summary>
    Private _IndirectFactor As Double = 0.0
    Private _warned As Boolean = False
    Private _pai As Boolean = False
    Private _alive As Boolean = True
    Private _WarnedIndirectly As Boolean = False
    Private _warnedByBroadcast As Boolean = False
    Private _WarnedByIndex As Integer
    ''' <summary>
    ''' -1 means never warned, and that value is written to the output shapefile.
    ''' </summary>
    Private _TimeStepWarned As Integer = -1
    Private _TimeStepPAI As Integer
    Private _path As List(Of PointD)
    Private _random As Random 'all hail randomness
    Public Event IndirectlyWarnOthers(ByVal warninghousehold As Integer, householdtowarn As Integer, Timestep As Integer, IndirectFactor As Double)
    Public Event Warned(ByVal timestep As Integer)

    Public Sub New(ByVal numpeople As Double, ByVal structureindex As Integer, householdindex As Integer, startinglocation As PointD, seed As Integer)
        _NumberofPeople = CInt(numpeople)
        _structureindex = structureindex
        _householdindex = householdindex
        _path = New List(Of PointD)
        _path.Add(startinglocation)
        _random = New Random(seed)
        _BroadcastFactors = New List(Of Double)
        _IndirectFactors = New List(Of Double)
    End Sub
    Public ReadOnly Property GetPopulation As Integer
        Get
            Return _NumberofPeople
        End Get

    End Property
    Public ReadOnly Property WarnedByindirect As Boolean
        Get
            Return _WarnedIndirectly
        End Get

    End Property
    Public ReadOnly Property WarnedbyDirect As Boolean
        Get
            Return _warnedByBroadcast
        End Get

    End Property
    Public ReadOnly Property GetStructureID As Integer
        Get
            Return _structureindex
        End Get
    End Property
    Public Shared WriteOnly Property SetTotalNumHouseholds As Integer
        Set(totalhouseholds As Integer)
            _TotalNumberOfHouseholds = totalhouseholds
        End Set
    End Property
    Public ReadOnly Property GetNumPeople As Integer
        Get
            Return _NumberofPeople
        End Get
    End Property
    Public ReadOnly Property GetPath As List(Of PointD)
        Get
            Return _path
        End Get
    End Property
    Public WriteOnly Property SetBroadcastFactor As Double
        Set(BroadcastFactor As Double)
            _BroadcastFactors.Add(BroadcastFactor)
        End Set
    End Property
    ''' <summary>
    ''' Removes the first equal value. RemoveIndirectFactor, set next with the same system's
    ''' factor, then settles which pair goes. Throws if the value is absent.
    ''' </summary>
    Public WriteOnly Property RemoveBroadcastFactor As Double
        Set(BroadcastFactor As Double)
            If _BroadcastFactors.Contains(BroadcastFactor) Then
                _RemovedBroadcastFactor = BroadcastFactor
                _RemovedBroadcastIndex = _BroadcastFactors.IndexOf(BroadcastFactor)
                _BroadcastFactors.Remove(BroadcastFactor)
            Else
                Throw New Exception("This factor did  not exist at this household previously")
            End If

        End Set
    End Property
    Public WriteOnly Property SetIndirectFactor As Double
        Set(IndirectFactor As Double)
            _IndirectFactors.Add(IndirectFactor)
        End Set
    End Property
    Public WriteOnly Property RemoveIndirectFactor As Double
        Set(IndirectFactor As Double)
            If _IndirectFactors.Contains(IndirectFactor) Then
                ' The pair that goes is the first holding both removed factors, so entry i of the
                ' two lists still comes from the same system.
                _BroadcastFactors.Insert(_RemovedBroadcastIndex, _RemovedBroadcastFactor)
                Dim pair As Integer = Enumerable.Range(0, _IndirectFactors.Count).First(
                    Function(zz) _IndirectFactors(zz) = IndirectFactor AndAlso _BroadcastFactors(zz) = _RemovedBroadcastFactor)
                _BroadcastFactors.RemoveAt(pair)
                _IndirectFactors.RemoveAt(pair)
            Else
                Throw New Exception("This factor did not exist at this household previously")
            End If
        End Set
    End Property
    Public ReadOnly Property IsWarned As Boolean
        Get
            Return _warned
        End Get
    End Property
    Public ReadOnly Property GetTimeStepWarned As Integer
        Get
            Return _TimeStepWarned
        End Get
    End Property

    Public Sub AdvanceTime(ByVal timestep As Integer)
        ''if people are warned, check to see if they tell others
        If _warned Then
            'then there is a chance they will warn the next person:
            If _random.NextDouble <= _IndirectFactor Then
                'chance that someone is warned
                Dim randhousehold As Integer = _random.Next(_TotalNumberOfHouseholds)
                'check to tell self
                If _WarnedIndirectly Then
                    ' Redraws until the target is neither itself nor the household that warned it.
                    ' This needs at least three households or it never ends.
                    Do While Not (randhousehold <> _householdindex And randhousehold <> _WarnedByIndex)
                        randhousehold = _random.Next(_TotalNumberOfHouseholds)
                    Loop
                Else
                    ' Needs at least two households or it never ends.
                    Do While randhousehold = _householdindex
                        randhousehold = _random.Next(_TotalNumberOfHouseholds)
                    Loop
                End If
                ' The target may already be warned, in which case WarnByIndirect ignores it.
                RaiseEvent IndirectlyWarnOthers(_householdindex, randhousehold, timestep, _IndirectFactor)
            End If
        Else
            'if not warned, hear about the warning.
            WarnByBroadcast(timestep)
        End If
    End Sub

    Public Sub WarnByBroadcast(ByVal timestep As Integer)
        ' Each active system gets its own draw, in list order, and the first success sets the
        ' indirect factor. Factors 0.3 and 0.5 give a 0.65 chance per step of being warned.
        For zz = 0 To _BroadcastFactors.Count - 1
            If _random.NextDouble <= _BroadcastFactors(zz) Then
                _warned = True
                _IndirectFactor = _IndirectFactors(zz)
                _TimeStepWarned = timestep
                _warnedByBroadcast = True
                RaiseEvent Warned(timestep)
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Only the first warning counts. Later ones keep the original time, source and factor.
    ''' </summary>
    Public Sub WarnByIndirect(ByVal warnedbyindex As Integer, ByVal timestep As Integer, ByVal indirectfactor As Double)
        If Not _warned Then
            _warned = True
            _WarnedIndirectly = True
            _WarnedByIndex = warnedbyindex
            _TimeStepWarned = timestep
            _IndirectFactor = indirectfactor
            RaiseEvent Warned(timestep)
        End If
    End Sub

End Class
