// Stand-in for the platform's validation result: valid or not, with the failed rules.
using System.Collections.Generic;
using DataAnnotationsValidationResult = System.ComponentModel.DataAnnotations.ValidationResult;

namespace DotNetNuke.Web.Validators
{
    public partial class ValidationResult
    {
        public ValidationResult(bool isValid, IList<DataAnnotationsValidationResult> errors)
        {
            IsValid = isValid;
            Errors = errors;
        }

        public bool IsValid { get; private set; }

        public IList<DataAnnotationsValidationResult> Errors { get; private set; }
    }
}
