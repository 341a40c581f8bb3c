''' <summary>
''' Maps an order string to a cycle kind and step, then derives from that pair a message subject, a
''' one-letter state code and a numeric event id. FindCycleOrder scans the fixed Cycles table and
''' rebuilds each candidate name with OrderName, so the table and OrderName must agree on spelling.
''' CycleType fields are read-only once constructed.
''' </summary>
Public Module modCycles
    Public Class CycleType
        Public ReadOnly Prefix As String
        Public ReadOnly Label As String
        Public ReadOnly Category As Category_Id
        Public ReadOnly Steps() As CycleStep
        Public ReadOnly Feminine As Boolean
        Public ReadOnly MasculineOrders As Boolean
        Public ReadOnly Pause As Boolean
        Public Sub New(Prefix As String, Label As String, Category As Category_Id, Steps() As CycleStep, Feminine As Boolean, Optional MasculineOrders As Boolean = False, Optional Pause As Boolean = False)
            Me.Prefix = Prefix
            Me.Label = Label
            Me.Category = Category
            Me.Steps = Steps
            Me.Feminine = Feminine
            Me.MasculineOrders = MasculineOrders
            Me.Pause = Pause
        End Sub
        ''' <summary>
        ''' Appends a step suffix to Prefix. MasculineOrders drops the final e, so Cycle de nuit
        ''' gives CYNDemarre while Coupe gives CoDemarree. TimeOut falls to Case Else and gives
        ''' Prefix followed by TimeOut.
        ''' </summary>
        Public Function OrderName(CStep As CycleStep) As String
            Select Case CStep
                Case CycleStep.Demarree : Return Prefix & If(MasculineOrders, "Demarre", "Demarree")
                Case CycleStep.Finie : Return Prefix & If(MasculineOrders, "Fini", "Finie")
                Case CycleStep.Repartie : Return Prefix & If(MasculineOrders, "Reparti", "Repartie")
                Case Else : Return Prefix & "TimeOut"
            End Select
        End Function
        ''' <summary>
        ''' Feminine adds an e to the participle, so Cueillette at step Finie with number 12 gives
        ''' "Cueillette 12 terminée". The TimeOut text does not change with gender.
        ''' </summary>
        Public Function Subject(CStep As CycleStep, Numero As String) As String
            Dim Fem As String = If(Feminine, "e", "")
            Dim txt As String
            Select Case CStep
                Case CycleStep.Demarree : txt = "démarré" & Fem
                Case CycleStep.Finie : txt = "terminé" & Fem
                Case CycleStep.Repartie : txt = "reparti" & Fem
                Case Else : txt = "Alerte TimeOut"
            End Select
            Return Label & " " & Numero & " " & txt
        End Function
        Public Function Etat(CStep As CycleStep) As String
            ' Pause overrides the step, so Attente reports T even once finished.
            If Pause Then Return "T"
            Select Case CStep
                Case CycleStep.Demarree : Return "T"
                Case CycleStep.Finie : Return "V"
                Case CycleStep.Repartie : Return "W"
                Case Else : Return "E"
            End Select
        End Function
        ''' <summary>
        ''' Sums the category and the step: Remplissage 40 plus TimeOut 9 gives 49.
        ''' </summary>
        Public Function EventId(CStep As CycleStep) As Integer
            Return CInt(Category) + CInt(CStep)
        End Function
    End Class
    Enum CycleStep
        Demarree = 0
        Finie = 1
        Repartie = 5
        TimeOut = 9
    End Enum

    ''' <summary>
    ''' Shared by five cycle kinds. Its order sets the order in which FindCycleOrder tries the
    ''' steps.
    ''' </summary>
    Private ReadOnly AllSteps() As CycleStep = {CycleStep.Demarree, CycleStep.TimeOut, CycleStep.Repartie, CycleStep.Finie}
    ''' <summary>
    ''' FindCycleOrder keeps the first entry whose generated name equals the order.
    ''' </summary>
    Private ReadOnly Cycles() As CycleType = {
        New CycleType("Cu", "Cueillette", Category_Id.Cueillette, AllSteps, True),
        New CycleType("Co", "Coupe", Category_Id.Coupe, AllSteps, True),
        New CycleType("CYN", "Cycle de nuit", Category_Id.CycleDeNuit, AllSteps, False, True),
        New CycleType("Remp", "Remplissage", Category_Id.Remplissage, AllSteps, False),
        New CycleType("Retour", "Retour", Category_Id.Retour, AllSteps, False),
        New CycleType("Attente", "Attente", Category_Id.Attente, {CycleStep.Demarree, CycleStep.Finie}, True, False, True)
        }

    ''' <summary>
    ''' On the first exact match, fills both ByRef arguments and returns True. With no match it
    ''' returns False and leaves them unchanged.
    ''' </summary>
    Public Function FindCycleOrder(Ordre As String, ByRef Cycle As CycleType, ByRef CStep As CycleStep) As Boolean
        For Each cyl In Cycles
            For Each stp In cyl.Steps
                If cyl.OrderName(stp) = Ordre Then
                    Cycle = cyl
                    CStep = stp
                    Return True
                End If
            Next
        Next
        Return False
    End Function
End Module
