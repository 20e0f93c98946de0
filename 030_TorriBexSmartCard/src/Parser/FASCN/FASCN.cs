namespace TorriBex.SmartCard.Parser.FASCN
{
    /// <summary>
    /// Category for the potential credential holder
    /// </summary>
    public enum OrganizationCategory
    {
        /// <summary>
        /// Numbering starts at 1, so a default or unset value of 0 names no category.
        /// </summary>
        FederalGovernmentAgency = 1,
        StateGovernmentAgency = 2,
        CommercialEnterprise = 3,
        ForeightGovernment = 4
    }

    /// <summary>
    /// Person Identifier Types
    /// </summary>
    public enum POACodes
    {
        /// <summary>
        /// Also starts at 1, so 0 matches no member.
        /// </summary>
        Employee = 1,
        Civil = 2,
        ExecutiveStaff = 3,
        UniformedService = 4,
        Contractor = 5,
        OrganizationalAffiliate = 6,
        OrganizationalBeneficiary = 7
    }

    
}
