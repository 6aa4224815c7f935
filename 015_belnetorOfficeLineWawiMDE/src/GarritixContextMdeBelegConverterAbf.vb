Imports belnetor.OfficeLine.Wawi.MDE.BusinessLogic
Imports Renlarex.OfficeLine.Engine
Imports Renlarex.OfficeLine.Shared

''' <summary>
''' Event context passed to extension handlers while a captured document is turned into a sales
''' document. Each constructor sets exactly one of the three converter fields; the other two
''' stay Nothing.
''' </summary>
Public Class GarritixContextMdeBelegConverterAbf
    Inherits GarritixContextEngine

    Private _errors As ApplicationStateInfo = Nothing
    Private _mdeBelegConverterOld As MdeBelegConverterPps = Nothing

    Private _mdeBelegConverterBase As MdeBelegConverterBase = Nothing
    Private _mdeBelegConverterAbf As MdeBelegConverterAbfBelege = Nothing

    Private _mdeBeleg As MdeBeleg = Nothing
    Private _beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
    Private _istSammelbeleg As Boolean = False
    Private _keinePruefungVorhandeneFreigaben As Boolean = False

    Private _cancel As Boolean
    Private _skipLiefersperre As Boolean
    Private _skipKreditlimit As Boolean

    Private _args As String
    Private _bag As ParameterBag

    ''' <summary>
    ''' The short constructors forward with an empty Args string and no Bag.
    ''' </summary>
    Public Sub New(ByVal mdeBelegConverter As MdeBelegConverterPps, ByVal mdeBeleg As MdeBeleg, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal istSammelbeleg As Boolean, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        Me.New(mdeBelegConverter, mdeBeleg, beleg, istSammelbeleg, errors, String.Empty, Nothing)
    End Sub

    Public Sub New(ByVal mdeBelegConverter As MdeBelegConverterAbfBelege, ByVal mdeBeleg As MdeBeleg, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal istSammelbeleg As Boolean, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        Me.New(mdeBelegConverter, mdeBeleg, beleg, istSammelbeleg, errors, String.Empty, Nothing)
    End Sub

    Public Sub New(ByVal mdeBelegConverter As MdeBelegConverterBase, ByVal mdeBeleg As MdeBeleg, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal istSammelbeleg As Boolean, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo)
        Me.New(mdeBelegConverter, mdeBeleg, beleg, istSammelbeleg, errors, String.Empty, Nothing)
    End Sub

    ''' <summary>
    ''' Only MdeBelegConverter returns a value for this form. MdeBelegConverterBase and
    ''' MdeBelegConverterAbfBelege return Nothing.
    ''' </summary>
    Public Sub New(ByVal mdeBelegConverter As MdeBelegConverterPps, ByVal mdeBeleg As MdeBeleg, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal istSammelbeleg As Boolean, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal args As String, ByVal bag As ParameterBag)
        _mdeBelegConverterOld = mdeBelegConverter
        _mdeBeleg = mdeBeleg
        _beleg = beleg
        _istSammelbeleg = istSammelbeleg
        _errors = errors
        _args = args
        _bag = bag
    End Sub

    ''' <summary>
    ''' Only MdeBelegConverterAbfBelege returns a value for this form.
    ''' </summary>
    Public Sub New(ByVal mdeBelegConverter As MdeBelegConverterAbfBelege, ByVal mdeBeleg As MdeBeleg, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal istSammelbeleg As Boolean, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal args As String, ByVal bag As ParameterBag)
        _mdeBelegConverterAbf = mdeBelegConverter
        _mdeBeleg = mdeBeleg
        _beleg = beleg
        _istSammelbeleg = istSammelbeleg
        _errors = errors
        _args = args
        _bag = bag
    End Sub
    ''' <summary>
    ''' Only MdeBelegConverterBase returns a value for this form.
    ''' </summary>
    Public Sub New(ByVal mdeBelegConverter As MdeBelegConverterBase, ByVal mdeBeleg As MdeBeleg, ByVal beleg As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg, ByVal istSammelbeleg As Boolean, ByVal errors As Renlarex.OfficeLine.Shared.ApplicationStateInfo, ByVal args As String, ByVal bag As ParameterBag)
        _mdeBelegConverterBase = mdeBelegConverter
        _mdeBeleg = mdeBeleg
        _beleg = beleg
        _istSammelbeleg = istSammelbeleg
        _errors = errors
        _args = args
        _bag = bag
    End Sub

    ''' <summary>
    ''' Settable by handlers; False unless a handler sets it.
    ''' </summary>
    Public Property SkipLiefersperre() As Boolean
        Get
            Return _skipLiefersperre
        End Get
        Set(value As Boolean)
            _skipLiefersperre = value
        End Set
    End Property

    Public Property SkipKreditlimit() As Boolean
        Get
            Return _skipKreditlimit
        End Get
        Set(value As Boolean)
            _skipKreditlimit = value
        End Set
    End Property

    Public Property Args() As String
        Get
            Return _args
        End Get
        Set(value As String)
            _args = value
        End Set
    End Property

    Public Property Bag() As ParameterBag
        Get
            ' Created on first read, so readers never get Nothing. If Nothing is assigned, the
            ' next read creates a fresh, empty bag.
            If _bag Is Nothing Then
                _bag = New ParameterBag
            End If

            Return _bag
        End Get
        Set(value As ParameterBag)
            _bag = value
        End Set
    End Property

    ''' <summary>
    ''' False until a handler sets it.
    ''' </summary>
    Public Property Cancel() As Boolean
        Get
            Return _cancel
        End Get
        Set(value As Boolean)
            _cancel = value
        End Set
    End Property

    Public ReadOnly Property Errors() As ApplicationStateInfo
        Get
            ' If the constructor got Nothing, a new instance is created here. Errors added to
            ' it are then not shared with the instance the caller holds.
            If _errors Is Nothing Then
                _errors = New ApplicationStateInfo()
            End If
            Return _errors
        End Get
    End Property


    ''' <summary>
    ''' Holds the converter from the MdeBelegConverterPps constructor only.
    ''' </summary>
    Public ReadOnly Property MdeBelegConverter() As MdeBelegConverterPps
        Get
            Return _mdeBelegConverterOld
        End Get
    End Property
    Public ReadOnly Property MdeBelegConverterBase() As MdeBelegConverterBase
        Get
            Return _mdeBelegConverterBase
        End Get
    End Property
    Public ReadOnly Property MdeBelegConverterAbfBelege() As MdeBelegConverterAbfBelege
        Get
            Return _mdeBelegConverterAbf
        End Get
    End Property
    Public ReadOnly Property MdeBeleg() As MdeBeleg
        Get
            Return _mdeBeleg
        End Get
    End Property
    Public ReadOnly Property Beleg() As Renlarex.OfficeLine.Wawi.BelegEngine.Beleg
        Get
            Return _beleg
        End Get
    End Property
    Public ReadOnly Property istSammelbeleg() As Boolean
        Get
            Return _istSammelbeleg
        End Get
    End Property
    Public Property KeinePruefungVorhandeneFreigaben() As Boolean
        Get
            Return _keinePruefungVorhandeneFreigaben
        End Get
        Set(ByVal value As Boolean)
            _keinePruefungVorhandeneFreigaben = value
        End Set
    End Property
End Class
