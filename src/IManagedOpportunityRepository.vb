''' <summary>
''' Stands alone and creates or fetches by id the concrete ManagedOpportunity class.
''' </summary>
Public Interface IManagedOpportunityRepository
    Function Create(argOpportunity As ManagedOpportunity) As Integer
    Function GetByOpportunityId(ID As Integer) As ManagedOpportunity
End Interface
