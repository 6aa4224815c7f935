''' <summary>
''' Diese Klasse enthält Konstanten, die für diese Assembly von Bedeutung sind.
''' </summary>
Public Class UiAbsatzKonstanten

#Region "Konstanten"
    'ErrorHandling
    ''' <summary>
    ''' Lizenzprüfung schlug fehl
    ''' </summary>
    Public Const ErrLizenzpruefung As Short = 5201
#End Region


#Region "Interne Strukturen"


    ''' <summary>
    ''' Definiert alle Optionen, die in Eigenschaftsoptionen zum Entity VORGANG 
    ''' gespeichert werden  können
    ''' </summary>
    Public Structure ImportdefinitionOptionen
        ''' <summary>
        ''' Aufbereitung der Importdefinition
        ''' </summary>
        Public Const IMPORT_DEF_OPTION_COLUMN_TITLES_WITH_DATE_VALUES As String = "ColumnTitlesWithDateValues"
    End Structure

    ''' <summary>
    ''' Definiert die Spaltenoptionen, die eim Spaltendefinitionen-Layout zum Entity VORGANG 
    ''' gespeichert werden  können
    ''' </summary>
    Public Structure ImportdefinitionSpaltenOptionen
        ''' <summary>
        ''' Definiert die Spaltenoptionen, die eim Spaltendefinitionen-Layout zum Entity VORGANG 
        ''' gespeichert werden  können
        ''' </summary>
        Public Shared ReadOnly Property IMPORT_DEF_COLUMN_OPTION_COLUMN_TITLE_WITH_DATE_VALUE() As String
            Get
                ' Exposed as a Shared ReadOnly property rather than a Const, so it cannot appear
                ' where a constant expression is required, such as an attribute argument. The text
                ' is fixed, so every call returns the same key. It differs from
                ' IMPORT_DEF_OPTION_COLUMN_TITLES_WITH_DATE_VALUES only by the singular Title and
                ' Value. This one is the per-column option; the plural one belongs to the whole
                ' import definition.
                Return "ColumnTitleWithDateValue"
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Definiert die Optionen, die bei unseren Mappings Verwendung finden.
    ''' </summary>
    Public Structure MappingOptionen

        ''' <summary>
        ''' Opttion, um eine Mengenart zuweisen zu können
        ''' </summary>
        Public Const UiAbsatzPlanungMappingOptionMengeart As String = "Mengeart"

        ''' <summary>
        ''' Opttion, um eine Menge zuweisen zu können
        ''' </summary>
        Public Const UiAbsatzPlanungMappingOptionMenge As String = "Menge"

        ''' <summary>
        ''' Opttion, um ein Datum zuweisen zu können
        ''' </summary>
        Public Const UiAbsatzPlanungMappingOptionDatum As String = "Datum"

    End Structure

    ''' <summary>
    ''' Definiert alle Klassen (Entitäten) für die ein Mapping angelegt werden kann
    ''' Unterstütze Klassen werden irrgendwer in Renlarex.OfficeLine.Integration von der Klasse Entities zurückgegeben
    ''' </summary>
    ''' <remarks>
    ''' Folgender Eintrag muss danach manuell eingestellt werden in ELBELORIntegrationsKonstanten
    ''' Private Const ENTITY_PLAN As String = "Plan"
    ''' </remarks>
    Public Structure MappingKlassen

        ''' <summary>
        ''' Als HeaderEntity beim Import von Warenkorb Positonen. 
        ''' </summary>
        Public Const EntityPlan As String = "Plan"

        ''' <summary>
        ''' Als PositionEntity beim Import von Planung Planpositionen. 
        ''' </summary>
        Public Const EntityPlanPosition As String = "PlanPosition"

    End Structure

#End Region

End Class
