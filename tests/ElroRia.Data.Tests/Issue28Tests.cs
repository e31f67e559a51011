using System;
using System.Collections.Generic;
using ElroRia.Data.Models;
using ElroRia.Data.Persistence;
using ElroRia.Data.Types;
using Xunit;

namespace ElroRia.Data.Tests
{
    /// <summary>Moving a scanned page to another item as its rear image (ItemRearImageChanger, which saves both items).</summary>
    public class Issue28Tests
    {
        [Fact]
        public void RearImageMovesToTheItemWithoutOne()
        {
            var batch = new Batch { Name = "R" + Guid.NewGuid().ToString("N").Substring(0, 12), DateCreated = DateTime.Now, Status = BatchStatus.Active, CreatedByUserId = 1 };
            batch.Id = new BatchRepository().Save(batch, TimeZoneInfo.Utc);
            var items = new List<Item>
            {
                new Item { BatchId = batch.Id, ItemType = (int)ItemType.Check, Sequence = 1, DateAdded = DateTime.Now, ItemIdentifier = Guid.NewGuid().ToString(), FrontImagePath = "front1.tif" },
                new Item { BatchId = batch.Id, ItemType = (int)ItemType.Check, Sequence = 2, DateAdded = DateTime.Now, ItemIdentifier = Guid.NewGuid().ToString(), FrontImagePath = "front2.tif", RearImagePath = "rear2.tif", RearImageIndex = 1 }
            };
            new ItemRepository().Insert(items);

            new ItemRearImageChanger().MoveRearImage(items[0].Id, items[1].Id, false, out Item to, out Item from);

            Assert.Equal("rear2.tif", new ItemRepository().Get(items[0].Id).RearImagePath);
            Assert.True(string.IsNullOrEmpty(new ItemRepository().Get(items[1].Id).RearImagePath));
        }
    }
}
