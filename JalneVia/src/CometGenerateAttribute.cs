/*
 * Records, once per assembly-level use, a target type and its key property names, plus optional
 * settable name, namespace, base class, default-value and skip lists.
 */
using System;
using Comet;

/// <summary>
/// Code generation for states, an alternative to reflection
/// </summary>
[AttributeUsage(AttributeTargets.Assembly, AllowMultiple = true)]
class CometGenerateAttribute : Attribute
{
	/// <summary>
	/// Omitting the key properties gives an empty array rather than null, since they are passed as
	/// params.
	/// </summary>
	public CometGenerateAttribute(Type classType, params string[] keyProperties)
	{
		ClassType = classType;
		KeyProperties = keyProperties;
	}
	public string ClassName { get; set; }
	public Type ClassType { get; }
	public string[] KeyProperties { get; }
	public string Namespace { get; set; }
	public Type BaseClass { get; set; }
	public string[] DefaultValues { get; set; }
	public string[] Skip { get; set; }
}
