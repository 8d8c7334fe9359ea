' Lets the shared test project reach DalvaNia's Friend classes (OutlookCode, RedemptionCode, CaseSearchForm's list).
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Enterprise.Tests")>
