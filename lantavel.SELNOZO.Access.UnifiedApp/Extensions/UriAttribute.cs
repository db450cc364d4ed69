/*
 * Accepts a value only if its text parses as an absolute URI, and otherwise returns the
 * attribute's ErrorMessage.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace lantavel.SELNOZO.Access.UnifiedApp.Extensions
{
	/// <summary>
	/// UriAttribute
	/// </summary>
	public class UriAttribute : ValidationAttribute
    {
        protected override ValidationResult IsValid(object value, ValidationContext validationContext)
        {
            if (!Uri.TryCreate(Convert.ToString(value), UriKind.Absolute, out _))
            {
                return new ValidationResult(ErrorMessage);
            }

            return ValidationResult.Success;
        }
    }
}
