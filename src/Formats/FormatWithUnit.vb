' Holds the unit-related display settings a Format carries: the unit to show, how the value is
' scaled (automatically or to a fixed prefix), how many relevant digits and how many decimal
' places to use. Every property setter stores its value and then raises the base class's
' OnPropertyChanged with the property's name. ResetDisplayUnit restores the empty unit without
' raising that notification.
Option Strict On
Option Explicit On
Option Infer Off

Namespace Obdedex.MeasurementFramework.Formats
Public Class FormatWithUnit
  Inherits Format

#Region "Variables"
  'private variables
  Private _displayUnit As Units.ConversionUnitBase = Units.StandardConversionUnits.Empty
  ''' <summary>
  ''' Auto by default; the fixed prefix below is only stored here, and nothing in this class ties it
  ''' to the mode.
  ''' </summary>
  Private _scaleMode As Units.ScaleMode = Units.ScaleMode.Auto
  Private _scaleModeFixPrefix As Units.Prefix = Units.Prefix.Empty
  ''' <summary>
  ''' The setter rejects anything below 1, so 0 is never stored.
  ''' </summary>
  Private _displayPrecision As Integer = Integer.MaxValue 'any number of relevant digits
  ''' <summary>
  ''' Unlike the precision, zero is allowed here, while negative values throw.
  ''' </summary>
  Private _decimalDigits As Integer = 8
#End Region 'Variables

#Region "Properties"
  Public Property DisplayUnit As Units.ConversionUnitBase
    Get
      Return _displayUnit
    End Get
    Set(value As Units.ConversionUnitBase)
      _displayUnit = value
      OnPropertyChanged("DisplayUnit")
    End Set
  End Property

  Public Property ScaleMode As Units.ScaleMode
    Get
      Return _scaleMode
    End Get
    Set(value As Units.ScaleMode)
      _scaleMode = value
      OnPropertyChanged("ScaleMode")
    End Set
  End Property

  Public Property ScaleModeFixPrefix As Units.Prefix
    Get
      Return _scaleModeFixPrefix
    End Get
    Set(value As Units.Prefix)
      _scaleModeFixPrefix = value
      OnPropertyChanged("ScaleModeFixPrefix")
    End Set
  End Property

  Public Property DisplayPrecision As Integer
    Get
      Return _displayPrecision
    End Get
    Set(value As Integer)
      ' The check runs before the assignment, so a rejected value keeps the old one and raises no
      ' change notification.
      If value < 1 Then Throw New ArgumentOutOfRangeException("value", value, My.Resources.Strings.FormatWithUnit_DisplayPrecision_ValueMustNotLessThan1)
      _displayPrecision = value
      OnPropertyChanged("DisplayPrecision")
    End Set
  End Property

  Public Property DecimalDigits As Integer
    Get
      Return _decimalDigits
    End Get
    Set(value As Integer)
      If value < 0 Then Throw New ArgumentOutOfRangeException("value", value, My.Resources.Strings.FormatWithUnit_DecimalDigits_MustNotLessThan0)
      _decimalDigits = value
      OnPropertyChanged("DecimalDigits")
    End Set
  End Property

#End Region 'Properties

#Region "Methods"
  Public Sub ResetDisplayUnit()
    ' Writes the field directly, so OnPropertyChanged listeners are not told about this reset.
    _displayUnit = Units.StandardConversionUnits.Empty
  End Sub
#End Region 'Methods

End Class 'FormatWithUnit
End Namespace
