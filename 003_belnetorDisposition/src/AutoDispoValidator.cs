/*
 * Checks a client's bill-of-materials rows for cycles, signalling success by returning normally.
 * Every article gets one shared node keyed by its lowercase number, and each element is attached
 * as a child of its list's node. AddChild walks up from the new child's parent chain and throws
 * ArgumentException when the same article and variant appear again.
 */
using Dapper;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace belnetor.Disposition
{
	public static class AutoDispoValidator
	{
		private class StuecklisteItem
		{
			public string Stueckliste { get; set; }
			public string Element { get; set; }
		}

		private class StueckListenNode
		{
			public string Artikelnummer { get; set; }
			public int AuspraegungId { get; set; }

			public List<StueckListenNode> Children { get; set; } = new List<StueckListenNode>();
			public StueckListenNode Parent { get; set; }

            public StueckListenNode()
            {
            }

            public void AddChild(StueckListenNode node)
			{
				node.Parent = this;
				Children.Add(node);
				node.Validate();
			}

			private void Validate()
			{
				// Comparison ignores case. ValidateStuecklistenHierarchie never sets
				// AuspraegungId, so both sides keep its default and only the article number
				// decides.
				var processedNode = Parent;
				while (processedNode != null)
				{
					if (processedNode.Artikelnummer.ToLower() == Artikelnummer.ToLower() && processedNode.AuspraegungId == AuspraegungId)
						throw new ArgumentException("Endlosschleife in Stueklisten Artikelnummer: " + Artikelnummer + ".");

					processedNode = processedNode.Parent;
				}
			}

			public StueckListenNode Clone()
			{
				var clone = (StueckListenNode)MemberwiseClone();
				clone.Children = new List<StueckListenNode>();
				foreach(var child in Children)
					clone.Children.Add(child.Clone());

				return clone;
			}
		}

		private static void FillHierarchie(StueckListenNode node, Dictionary<string, StueckListenNode> nodes)
		{
			foreach (var child in node.Children)
			{
				if (!nodes.ContainsKey(child.Artikelnummer.ToLower()))
					continue;

				foreach (var subChild in nodes[child.Artikelnummer.ToLower()].Clone().Children)
					child.AddChild(subChild);
			}
		}

		public static void ValidateStuecklistenHierarchie(IDbConnection conn, IDbTransaction trans, short manId)
		{
			var stm = @"select Stueckliste, Element from ELBELORArtikelStueckliste where Mandant = @Mandant";
			// Dapper maps each row onto StuecklisteItem by column name within the given
			// transaction.
			var rows = conn.Query<StuecklisteItem>(stm, new { Mandant = manId }, transaction: trans);

			var result = new Dictionary<string, StueckListenNode>();
			var stueckisteGrouped = rows.GroupBy(i => i.Stueckliste.ToLower());
			foreach (var stueckliste in stueckisteGrouped)
			{
				StueckListenNode head = null;
				if (!result.TryGetValue(stueckliste.Key, out head))
				{
					head = new StueckListenNode() { Artikelnummer = stueckliste.Key};
					result.Add(head.Artikelnummer, head);
				}

				foreach (var element in stueckliste)
				{
					StueckListenNode child;
					if (!result.ContainsKey(element.Element.ToLower()))
					{
						child = new StueckListenNode() { Artikelnummer = element.Element.ToLower() };
						result.Add(child.Artikelnummer, child);
					}
					else
					{
						child = result[element.Element.ToLower()];
					}

					// Nodes are shared, so adding a node overwrites its Parent with the latest
					// list. For example, if A contains B and B contains A, attaching A under B
					// reaches A again through B's parent and throws.
					head.AddChild(child);
				}
			}


		}
	}
}
