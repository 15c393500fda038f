// Stand-in for the platform's object validator: checks an object's data annotations.
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using DataAnnotationsValidationResult = System.ComponentModel.DataAnnotations.ValidationResult;

namespace DotNetNuke.Web.Validators
{
    public partial class Validator
    {
        public ValidationResult ValidateObject(object target)
        {
            var errors = new List<DataAnnotationsValidationResult>();
            bool valid = System.ComponentModel.DataAnnotations.Validator.TryValidateObject(target, new ValidationContext(target, null, null), errors, true);
            return new ValidationResult(valid, errors);
        }
    }
}
