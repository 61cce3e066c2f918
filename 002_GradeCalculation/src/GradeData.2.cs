/*
 * Carries one grading result in public fields with no logic; each field stays null or false until
 * assigned.
 */
using System.Collections.Generic;


namespace GradeCalculation
{
    public class GradeData
    {
        public string Grade;
        public Dictionary<string, decimal> Remarks;
        public Dictionary<string, long> SpecialGrade;
        public List<string> CertificateText;
        public string OfficalGradeText;
        public bool isGraded;
    }
}
