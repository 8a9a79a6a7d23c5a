using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Xunit;

namespace C1.WPF.TreeView.Tests
{
    /// <summary>
    /// The panels' internal AggregatingTable&lt;double, DoubleSumAggregator&gt;, reached by reflection:
    /// the assembly's theme attribute names WPF, which Mono cannot load to read an
    /// InternalsVisibleTo attribute beside it.
    /// </summary>
    internal class Table
    {
        private static readonly Assembly TreeView = Assembly.Load("C1.WPF.TreeView");
        private static readonly Type TableType = TreeView.GetType("C1.WPF.TreeView.AggregatingTable`2")
            .MakeGenericType(typeof(double), TreeView.GetType("C1.WPF.TreeView.DoubleSumAggregator"));
        private readonly object _table;

        public Table(IEnumerable<double> lengths)
        {
            _table = Activator.CreateInstance(TableType, lengths);
        }

        private object Call(string name, params object[] args)
        {
            return TableType.GetMethods().Single(m => m.Name == name && m.GetParameters().Length == args.Length).Invoke(_table, args);
        }

        private static (int Index, double Offset) Read(object indexOffset)
        {
            var type = indexOffset.GetType();
            return ((int)type.GetField("Index").GetValue(indexOffset), (double)type.GetField("Offset").GetValue(indexOffset));
        }

        public int Count => (int)TableType.GetProperty("Count").GetValue(_table);
        public double TotalLength() => (double)Call("TotalLength");
        public double GetLength(int index) => (double)Call("GetLength", index);
        public (int Index, double Offset) FindByIndex(int index) => Read(Call("FindByIndex", index));
        public (int Index, double Offset) FindByLength(double length) => Read(Call("FindByLength", length));
        public void Update(int index, double length) => Call("Update", index, length);
    }

    /// <summary>
    /// The row-height table of the tree view's panels: offsets of rows, the row at a position, and
    /// updates when a row's height changes. The table groups rows by ten on each level.
    /// </summary>
    public class AggregatingTableTests
    {
        private static double[] Heights(int count)
        {
            return Enumerable.Range(0, count).Select(i => 20.0 + i % 7 * 5).ToArray();
        }

        private static double Offset(double[] heights, int index)
        {
            return heights.Take(index).Sum();
        }

        [Fact]
        public void RowOffsetsAndTotalsAreSumsOfTheRowsBefore()
        {
            // One row, one full group, a group and one row, two and three levels of groups.
            foreach (var count in new[] { 1, 10, 11, 101, 250 })
            {
                var heights = Heights(count);
                var table = new Table(heights);
                Assert.Equal(count, table.Count);
                Assert.Equal(heights.Sum(), table.TotalLength());
                for (var i = 0; i < count; i++)
                {
                    Assert.Equal(Offset(heights, i), table.FindByIndex(i).Offset);
                    Assert.Equal(heights[i], table.GetLength(i));
                }
            }
        }

        [Fact]
        public void PositionFindsTheRowThatHoldsIt()
        {
            // Rows of 20: the 150 rows end at 3000.
            var table = new Table(Enumerable.Repeat(20.0, 150));
            var inside = table.FindByLength(1234);
            Assert.Equal(61, inside.Index);
            Assert.Equal(1220, inside.Offset);
            // A row's top edge belongs to that row, not the one above.
            Assert.Equal(100, table.FindByLength(2000).Index);
            Assert.Equal(0, table.FindByLength(-5).Index);
            // Past the end the index is the row count and the offset the total.
            var past = table.FindByLength(5000);
            Assert.Equal(150, past.Index);
            Assert.Equal(3000, past.Offset);

            var empty = new Table(new double[0]);
            Assert.Equal(0, empty.TotalLength());
            Assert.Equal(0, empty.FindByLength(10).Index);
        }

        [Fact]
        public void UpdatedRowMovesTheRowsAfterIt()
        {
            var heights = Heights(250);
            var table = new Table(heights);
            // An item of row 37 expands to 140; the last row, alone in its group, shrinks.
            foreach (var (index, height) in new[] { (37, 140.0), (249, 3.0), (0, 0.0) })
            {
                heights[index] = height;
                table.Update(index, height);
            }
            Assert.Equal(heights.Sum(), table.TotalLength());
            for (var i = 0; i < heights.Length; i++)
            {
                Assert.Equal(Offset(heights, i), table.FindByIndex(i).Offset);
            }
            var atExpandedRow = table.FindByLength(Offset(heights, 37) + 130);
            Assert.Equal(37, atExpandedRow.Index);
            Assert.Equal(38, table.FindByLength(Offset(heights, 38)).Index);
        }
    }
}
