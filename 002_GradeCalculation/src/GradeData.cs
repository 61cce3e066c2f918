/*
 * Holds one sample's grading outcome: grade, official text, special grades keyed to factor id or
 * -1, valued remarks, certificate lines, graded flag.
 */
using System.Collections.Generic;

namespace GradeCalculation
{
    public class GradeData
    {
        public string Grade { get; set; }
        public string OfficalGradeText { get; set; }
        public Dictionary<string, long> SpecialGrade { get; set; }
        public Dictionary<string, decimal> Remarks { get; set; }
        public List<string> CertificateText { get; set; }
        public bool isGraded { get; set; }
    }
}
