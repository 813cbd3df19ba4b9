using System;
using System.Collections;
using Quatezo;

namespace Quatezo.IO

{
	/// <summary>
	/// Matches when any of its child conditions matches.
	/// </summary>
	public class OrSearchCondition : SearchCondition
	{
		private readonly SearchCondition[] _cs;

		public OrSearchCondition(params object[] conditions) : base(SearchConditionFileTypes.Any)
		{
			_cs = ExtractConditions(conditions);
			// The count is taken after ExtractConditions, so fewer than two extracted conditions
			// throws even if more objects were passed.
			if(_cs.Length < 2)
				throw new ArgumentOutOfRangeException("conditions", _cs.Length, "An OrSearchCondition requires at least two conditions.");
		}

		public override bool Matches(IFileInfo file)
		{
			if(file == null)
				throw new ArgumentNullException("file");

			// Any result other than No counts as a match.
			return !(MatchesOneCondition(file, _cs, FileTypes) == SearchConditionResult.No);
		}

		public IEnumerable Conditions { get { return _cs; } }

		/// <summary>
		/// Reading returns the union of the children's file types. Writing pushes the same value
		/// down to every child.
		/// </summary>
		public override SearchConditionFileTypes FileTypes
		{
			get
			{
				SearchConditionFileTypes ret = SearchConditionFileTypes.None;
				foreach(SearchCondition s in _cs)
					ret |= s.FileTypes;
				return ret;
			}
			set
			{
				foreach(SearchCondition s in _cs)
					s.FileTypes = value;
			}
		}
	}
}
