using System;
using Comet;

/// <summary>
/// Places the generated classes in the main namespace so XAML can find it
/// </summary>
[AttributeUsage(AttributeTargets.Assembly | AttributeTargets.Class, AllowMultiple = true)]
public class GenerateStateClassAttribute : Attribute
{
	public GenerateStateClassAttribute()
	{
	}

	public GenerateStateClassAttribute(Type classType)
	{
		ClassType = classType;
	}
	public string ClassName { get; set; }
	public Type ClassType { get; }
	public string Namespace { get; set; }
}
