/*
 * Template format codes grouped by hundreds; Default shares 401 with BioEngine6, so the two
 * compare equal.
 */
namespace Evsator.Application.Framework.IdxBioEngine6
{
    public enum IdxTemplateType
    {
        ISO_IEC_19794_2_2005_Record = 101,
        ISO_IEC_19794_2_2005_CardNormal = 102,
        ISO_IEC_19794_2_2005_CardCompact = 103,
        BioEngine3 = 201,
        AnsiIncits378 = 301,
        BioEngine6 = 401,
        ILO_SID_2003 = 501,
        Default = 401,
    }
}
