using System.Data;
using System.Text.RegularExpressions;

namespace libSmartCard.Utility;

/// <summary>
/// The outcome of a check of a new PIN (PinVerify.Verify); Success lets it go to the card.
/// </summary>
public enum PinVerifyReturn
{
    Success,
    PinTooShort,
    PinTooLong,
    /// <summary>The PIN matches one of the rules (PinRuleReturnValue.Rule).</summary>
    RuleVerificationError,
    PinNotInitialized,
    UnknownError,
    NoRules,
    Wrong
}

/// <summary>
/// Digits: the characters a PIN may hold; Pattern: a PIN too easy to guess.
/// </summary>
public enum PinRuleType
{
    Digits,
    Pattern
}

/// <summary>
/// A rule of config/libPinVerifyRules.xml (a Rule element): a PIN that matches its pattern, a regular expression, is refused.
/// </summary>
public class PinRule
{
    internal PinRule(int id, PinRuleType ruleType, string pattern)
    {
        Id = id;
        RuleType = ruleType;
        Pattern = pattern;
    }

    public int Id { get; }

    public PinRuleType RuleType { get; }

    internal string Pattern { get; }
}

/// <summary>
/// The outcome of a check and the rule that refused the PIN (null when none did).
/// </summary>
public class PinRuleReturnValue
{
    public PinRuleReturnValue()
    {
    }

    public PinRuleReturnValue(PinRule rule, PinVerifyReturn value)
    {
        Rule = rule;
        Value = value;
    }

    public PinRule Rule { get; }

    public PinVerifyReturn Value { get; }
}

/// <summary>
/// Checks a new PIN against its length and the rules before it is sent to the card.
/// </summary>
public class PinVerify
{
    private List<PinRule> rules;

    /// <summary>
    /// Takes the rules: the Rule rows of config/libPinVerifyRules.xml (attributes Id, Type, Pattern). False when there is no Rule table.
    /// </summary>
    public bool Init(DataSet rules)
    {
        if (rules?.Tables["Rule"] is not DataTable table)
            return false;
        this.rules = table.Rows.Cast<DataRow>()
            .Select(row => new PinRule(int.Parse((string)row["Id"]), Enum.Parse<PinRuleType>((string)row["Type"]), (string)row["Pattern"]))
            .ToList();
        return true;
    }

    public PinVerifyReturn Verify(string pin, int minLen, int maxLen, out PinRuleReturnValue ret)
    {
        PinVerifyReturn value = rules == null ? PinVerifyReturn.PinNotInitialized
            : pin.Length < minLen ? PinVerifyReturn.PinTooShort
            : pin.Length > maxLen ? PinVerifyReturn.PinTooLong
            : PinVerifyReturn.Success;
        PinRule broken = value == PinVerifyReturn.Success ? rules.FirstOrDefault(rule => Regex.IsMatch(pin, rule.Pattern)) : null;
        if (broken != null)
            value = PinVerifyReturn.RuleVerificationError;
        ret = new PinRuleReturnValue(broken, value);
        return value;
    }
}
