/*
 * Declares a set of numeric response codes and a combinable set of bit flags that select which
 * parts to include in a result.
 */
using System;

namespace BRIDATOR.WebServices.Client_2_0 {
    public enum ResponseCode {
        Success = 200,
        ClientError = 400,
        UserNotValid = 407,
        ParametersNotValid = 405,
        XmlNotValid = 406,
        DatabaseError = 502,
        ApplicationError = 504
    }

    /// <summary>
    /// Every member is a separate power of two, so members combine with bitwise OR;
    /// INCLUDE_CANDIDATE | INCLUDE_EVENT is 5.
    /// </summary>
    [Flags]
    public enum ResultInclusionFlags {
        /// <summary>
        /// Zero sets no bit, so it is the empty selection.
        /// </summary>
        None = 0,
        INCLUDE_CANDIDATE = 1,
        INCLUDE_CENTER = 2,
        INCLUDE_EVENT = 4,
        INCLUDE_ACTIONS = 8,
        INCLUDE_QUESTIONS = 0x10,
        INCLUDE_GROUPS = 0x20,
        INCLUDE_DIAGNOSTICS = 0x40,
        INCLUDE_SECTIONS = 0x80,
        INCLUDE_STARTS = 0x100,
        INCLUDE_TIMING = 0x200,
        INCLUDE_SURVEYQUESTIONS = 0x400,
        INCLUDE_ESSAYS = 0x800,
        INCLUDE_ORDERS = 0x1000,
        INCLUDE_INSTITUTIONS = 0x2000,
        INCLUDE_COHORTS = 0x4000,
        INCLUDE_CUSTOMQUESTIONS = 0x8000
    }
}
