/*
 * Exposes the presentation layer's EC expression accessor syntax under a ProjectWise view name.
 */
using Bentley.EC.Presentation;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    public class PWViewConstants
        {
        public static readonly string PROPERTY_ACCESSOR_SYNTAX = PresentationConstants.ACCESSORSYNTAX_ECEXPRESSION;
        }
    }
