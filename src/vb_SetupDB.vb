Imports System.Data.SqlClient
Module vb_SetupDB
    ''' <summary>
    ''' Builds one CREATE DATABASE statement and may turn it into an attach of files already on
    ''' disk. It then detaches any database registered under the same name, runs the statement and
    ''' switches the result to simple recovery. iStep records how far it got, and every error is
    ''' logged with that step and rethrown to the caller.
    ''' </summary>
    Public Sub CreateNewDatabase(dbName As String)
        ' Strips every " Installer" from the data path, so a path ending in "\App Installer"
        ' becomes one ending in "\App".
        Dim dbLoc As String = GetDataPath.Replace(" Installer", "")
        Log($"Creating new Database in {dbLoc}")
        ' CreateDirectory also creates missing parent folders and does nothing if the folder
        ' already exists. SQL Server does not create the folder named in FILENAME, so the CREATE
        ' below needs it to be there first.
        System.IO.Directory.CreateDirectory(dbLoc)
        ' dbName goes straight into the statement as the database name, as the logical file names
        ' (dbName and dbName_Log) and as the file names. For dbName X the files are dbLoc\X.mdf at
        ' 16 MB and dbLoc\X.ldf at 4 MB, each growing by 10 percent. The path sits inside single
        ' quotes, so it must not contain one.
        Dim Sql As String = $"CREATE DATABASE {dbName} on PRIMARY (
                    NAME={dbName}, 
                    FILENAME = '{dbLoc}\{dbName}.mdf', 
                    SIZE = 16MB, 
                    FILEGROWTH = 10%) 
                    LOG ON 
                    (NAME = {dbName}_Log, 
                    FILENAME = '{dbLoc}\{dbName}.ldf', 
                    SIZE = 4MB, 
                    FILEGROWTH = 10%)"

        'Get ready for existing BrickTracDB
        If IO.File.Exists($"{dbLoc}\{dbName}.mdf") Then
            ' Only the .mdf file is checked here. Answering Yes appends FOR ATTACH, so SQL Server
            ' opens the existing files under these names instead of creating empty ones, and
            ' whatever data they held is kept.
            If MsgBox("BrickTrac has found a database file that might be from a previous installation. Should we try to restore it?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                Sql &= " FOR ATTACH"
            Else
                ' Answering No moves the old files aside so the CREATE can write fresh ones; each
                ' file gets its own creation date appended, for example X.mdf becomes
                ' X_yyyy-MM-dd.mdf. Rename raises an error if a file with the new name already
                ' exists, and that error leaves the method before any connection is opened.
                Rename($"{dbLoc}\{dbName}.mdf", $"{dbLoc}\{dbName}_{IO.File.GetCreationTime($"{dbLoc}\{dbName}.mdf"):yyyy-MM-dd}.mdf")
                Rename($"{dbLoc}\{dbName}.ldf", $"{dbLoc}\{dbName}_{IO.File.GetCreationTime($"{dbLoc}\{dbName}.ldf"):yyyy-MM-dd}.ldf")
            End If
        End If

        ' iStep is 1 while checking the role and detaching, 2 while running the CREATE and 3 while
        ' setting recovery; both Catch blocks put it into the logged message.
        Dim iStep As Integer = 1
        Using conn As New SqlConnection(GetBaseConnectionString)
            Try
                Log($"Step {iStep} connection string = {conn.ConnectionString}")
                ' IS_SRVROLEMEMBER gives 1 or 0 for the dbcreator role, or NULL for a role name it
                ' does not know. The result is only logged, so a login without the role carries on
                ' and fails at the CREATE in step 2.
                Log($"Does user have permission to create a database? {GetSqlVal(Of String)(conn, "SELECT IS_SRVROLEMEMBER ('dbcreator')")}")
                'If the DB still exists here, try to detach it
                If GetSqlVal(Of Integer)(conn, "SELECT COUNT(1) FROM sys.databases WHERE name=@dbName", New List(Of SqlParameter) From {New SqlParameter("@dbName", dbName)}) = 1 Then DoSql(conn, "EXEC sp_detach_db @dbName", New List(Of SqlParameter) From {New SqlParameter("@dbName", dbName)})
                ' The check just above counts databases named dbName and runs sp_detach_db when it
                ' finds one. The server then no longer holds that name, so the CREATE below does
                ' not fail on a duplicate.
                iStep = 2
                Log($"Step {iStep} connection string = {conn.ConnectionString}")
                ' Runs either the plain CREATE or, after a Yes above, the FOR ATTACH form; in both
                ' cases the files are the ones under dbLoc.
                DoSql(conn, Sql)
                iStep = 3
                Log($"Step {iStep} connection string = {conn.ConnectionString}")
                ' Simple recovery lets the log be truncated at checkpoints instead of waiting for
                ' log backups. It is set on attached databases as well as new ones.
                DoSql(conn, $"ALTER DATABASE {dbName} SET RECOVERY SIMPLE;")
            Catch ex1 As InvalidOperationException
                ' InvalidOperationException is caught ahead of the general Exception clause, which
                ' would otherwise take it. This path also logs the connection string and dbName.
                LogError($"Invalid operation error creating your database at step #{iStep}: {ex1.Message}. Connection String = {conn.ConnectionString}; DBName = {dbName}", "mu")
                ' Rethrowing after logging leaves the caller to stop setup, while the Using block
                ' still disposes the connection.
                Throw ex1
            Catch ex2 As Exception
                LogError($"Error creating your database: {ex2.Message} at step #{iStep}", "mu")
                Throw ex2
            End Try
        End Using

    End Sub

    Public Sub BuildDatabase()
        Dim CurrentVersion As String = GetCurrentVersion()
        KillDBLocks()

        'Part 1: Set up the database
        Using conn As New SqlConnection(GetDBConnectionString(360))
            'Get BrickTrac options settled first
            If UpdateRequired(CurrentVersion, "0.99.0.0") Then
                ' Creation order follows the foreign keys: Color_List, Category_List, Item_List,
                ' Order_List, Selling.Item_List, Batches, Locations and Theme_List each come
                ' before the tables that point at them, and the views come after all tables. The
                ' one exception is Inventories, whose key to Locations is added later by ALTER
                ' TABLE.
                Log("Building Database from 0.99.0.0")

                ' Settings holds one row per (Profile, Setting) pair, and every seeded row belongs
                ' to profile 1 with its value stored as text.
                DoSql(conn, "CREATE TABLE [dbo].[Settings] ([Profile] INT NOT NULL, [Setting] VARCHAR(255) NOT NULL, [Value] NVARCHAR(MAX) NULL, CONSTRAINT [PK_S] PRIMARY KEY ([Profile], [Setting]));")
                DoSql(conn, "INSERT INTO Settings VALUES(1,'PriceAge','30');")
                DoSql(conn, "INSERT INTO Settings VALUES(1,'PriceRefreshPct','10');")
                ' The currency comes from the region of the current culture: for en-US,
                ' RegionInfo("en-US").ISOCurrencySymbol is USD.
                DoSql(conn, $"INSERT INTO Settings VALUES(1,'StoreCurrency','{New Globalization.RegionInfo(Globalization.CultureInfo.CurrentCulture.Name).ISOCurrencySymbol }');")
                DoSql(conn, "INSERT INTO Settings VALUES(1,'DatabaseVer','1');")
                DoSql(conn, "INSERT INTO Settings VALUES(1,'PriceAuto','0');")
                ' StoreCY takes the same region's two-letter code, US for en-US, which has the
                ' same two-character form as SellerCy and BuyerCy in Sales_History_Agg.
                DoSql(conn, $"INSERT INTO Settings VALUES(1,'StoreCY','{New Globalization.RegionInfo(Globalization.CultureInfo.CurrentCulture.Name).TwoLetterISORegionName}');")
                DoSql(conn, "INSERT INTO Settings VALUES(1,'SettingsVer','1');")
                DoSql(conn, "INSERT INTO Settings VALUES (1,'VerboseLogging','1');")

                'BrickLink Cataloging
                DoSql(conn, "CREATE SCHEMA bricklink;")
                ' Color_List must exist before Order_Items, Price_Guide, Inventories,
                ' Price_Overrides, Location_Map and Item_History, because all of them reference
                ' ColorID.
                DoSql(conn, "CREATE TABLE [Bricklink].[Color_List] ([ColorID] SMALLINT NOT NULL, [ColorName] VARCHAR (50) NULL, [ColorCode] VARCHAR (6) NULL, [ColorType] VARCHAR (25) NULL, CONSTRAINT PK_BCol PRIMARY KEY CLUSTERED ([ColorID] ASC));")
                DoSql(conn, "CREATE TABLE [Bricklink].[Category_List] ([CatID] SMALLINT NOT NULL PRIMARY KEY, [CategoryName] VARCHAR(75) NULL);")
                ' A single DoSql call carries several statements separated by semicolons. They
                ' create the table keyed by (ItemType, Number) and separate indexes on Number,
                ' Category_ID and ItemType for lookups on one column. Set_Parts and Item_History
                ' reference the (ItemType, Number) pair.
                DoSql(conn, "CREATE TABLE [Bricklink].[Item_List] ([ItemType] VARCHAR (25) Not NULL, [Category_ID] SMALLINT Not NULL, [Number] VARCHAR (50) Not NULL, [Name] VARCHAR (350) NULL, [Year]VARCHAR (4) NULL, [Weight] NUMERIC (7,2) NULL, [DimX] NUMERIC(5) NULL, [DimY] NUMERIC(5) NULL, [DimZ] NUMERIC(5) NULL, CONSTRAINT [FK_BIL_Cat] FOREIGN KEY ([Category_ID]) REFERENCES [Bricklink].[Category_List] ([CatID]), CONSTRAINT [PK_BIL] PRIMARY KEY ([ItemType], [Number]));CREATE NONCLUSTERED INDEX [IDX_BLIL_Num] On [Bricklink].[Item_List]([Number] ASC);CREATE NONCLUSTERED INDEX [IDX_BLIL_Cat] On [Bricklink].[Item_List]([Category_ID] ASC);CREATE NONCLUSTERED INDEX [IDX_BLIL_Type] On [Bricklink].[Item_List]([ItemType] ASC);")
                DoSql(conn, "CREATE TABLE [Bricklink].[Order_List] ([OrderID] BIGINT NOT NULL, [OrderTS] DATETIME2 (7) NULL, [BuyerName] NVARCHAR (100) NULL, [BuyerEmail] NVARCHAR (100) NULL, [Total_Count] INT NULL, [Unique_Count] INT NULL, [Status] VARCHAR (25) NULL, [Remarks] TEXT NULL, [TotalWeight] NUMERIC (7, 2) NULL, [PaymentStatus] VARCHAR (25) NULL, [ShipTracking] VARCHAR (50) NULL, [ShipDate] DATE NULL, [ShipAddress] NVARCHAR (MAX) NULL, [ShipName] NVARCHAR (100) NULL, [CostSubtotal] NUMERIC (9, 4) NULL, [CostTotal] NUMERIC (9, 4) NULL, [Filed] BIT NULL, [PaymentMethod] NVARCHAR (100) NULL, [PaymentCur] VARCHAR (3) NULL, [PaymentDate] DATE NULL, [Insure] BIT NULL, [Invoiced] BIT NULL, [DriveThruSent] BIT NULL, [ShipMethod] NVARCHAR (100) NULL, [CostFinal] NUMERIC (9, 4) NULL, CONSTRAINT PK_BOL PRIMARY KEY CLUSTERED ([OrderID] ASC));")
                ' Order_Items has no primary key. Its ItemNum and ItemType are not tied to
                ' Item_List, but Order_Items_Query inner-joins them, so lines without a matching
                ' item drop out of that view.
                DoSql(conn, "CREATE TABLE [Bricklink].[Order_Items] ([OrderID] BIGINT NOT NULL, [Batch] TINYINT NOT NULL, [ItemNum] VARCHAR (255) NOT NULL, [ItemType] VARCHAR (255) NOT NULL, [ColorID] SMALLINT NOT NULL, [Location] NVARCHAR (1000) NOT NULL, [Qty] SMALLINT NULL, [UnitPrice] NUMERIC (7, 3) NULL, [Cond] CHAR (1) NULL, [Comp] CHAR (1) NULL, CONSTRAINT [FK_BOI_Color] FOREIGN KEY ([ColorID]) REFERENCES [Bricklink].[Color_List] ([ColorID]), CONSTRAINT [FK_BOI_Order] FOREIGN KEY ([OrderID]) REFERENCES [Bricklink].[Order_List] ([OrderID]));")
                ' PriceDate is part of the key, so each item, color and condition can hold one row
                ' per day; Price_Strategy_Query reads only the newest date per item.
                DoSql(conn, "CREATE TABLE [Bricklink].[Price_Guide] ([PriceDate] DATE NOT NULL, [ItemNo] VARCHAR (25) NOT NULL, [ItemType] VARCHAR (10) NOT NULL, [Color] SMALLINT NOT NULL, [Cond] CHAR (1) NOT NULL, [Curr] CHAR (3) NULL, [SoldMinPrice] NUMERIC (9, 4) NULL, [SoldMaxPrice] NUMERIC (9, 4) NULL, [SoldAvgPrice] NUMERIC (9, 4) NULL, [SoldQtyAvgPrice] NUMERIC (9, 4) NULL, [SoldLotQty] SMALLINT NULL, [SoldItemQty] SMALLINT NULL, [StockMinPrice] NUMERIC (9, 4) NULL, [StockMaxPrice] NUMERIC (9, 4) NULL, [StockAvgPrice] NUMERIC (9, 4) NULL, [StockQtyAvgPrice] NUMERIC (9, 4) NULL, [StockLotQty] SMALLINT NULL, [StockItemQty] SMALLINT NULL, CONSTRAINT [PK_BPG] PRIMARY KEY CLUSTERED ([PriceDate] ASC, [ItemNo] ASC, [ItemType] ASC, [Color] ASC, [Cond] ASC), CONSTRAINT [FK_BPG_Color] FOREIGN KEY ([Color]) REFERENCES [Bricklink].[Color_List] ([ColorID]));")
                ' Sales_History_Agg has no primary key; its clustered index on (ItemNo, Color,
                ' Cond) matches the join in Price_Strategy_Query.
                DoSql(conn, "CREATE TABLE [Bricklink].[Sales_History_Agg] ([ItemType] CHAR (1) NOT NULL, [ItemNo] VARCHAR (25) NOT NULL, [Color] SMALLINT NOT NULL, [Cond] CHAR (1) NOT NULL, [SellerCy] CHAR (2) NOT NULL, [BuyerCy] CHAR (2) NOT NULL, [OrderDate] DATE NOT NULL, [Sales] SMALLINT NOT NULL, [TotalQty] INT NOT NULL, [AvgPrice] NUMERIC(9,4) NOT NULL, [WtdAvgPrice] NUMERIC(9,4) NOT NULL); CREATE CLUSTERED INDEX [IX_BSHA] ON [Bricklink].[Sales_History_Agg]([ItemNo] ASC, [Color] ASC, [Cond] ASC); CREATE NONCLUSTERED INDEX [IX_BSHA_Date] ON [Bricklink].[Sales_History_Agg]([OrderDate] ASC);")
                DoSql(conn, "CREATE TABLE [Bricklink].[Seller_Notes] ([WhenField] VARCHAR(25) NOT NULL, [Condition] TINYINT NOT NULL DEFAULT 1, [HasValue] NVARCHAR(50) NOT NULL, [AddNote] NVARCHAR(max) NOT NULL, [Priority] SMALLINT NOT NULL, [Stop] BIT NOT NULL DEFAULT 0, CONSTRAINT [PK_BSN] PRIMARY KEY ([WhenField], [HasValue], [Condition]));")
                ' The single seed row uses HasValue 'F', the same code that Condition_List later
                ' seeds for Filler.
                DoSql(conn, "INSERT INTO Bricklink.Seller_Notes VALUES('Cond',1,'F','FILLER Item - May be discolored, scratched or unsightly.',1,0);")

                'Sets
                DoSql(conn, "CREATE TABLE [Bricklink].[Set_Parts] ([SetNum] VARCHAR (50) NOT NULL, [ItemType] VARCHAR (25) NOT NULL, [ItemID] VARCHAR (50) NOT NULL, [Qty] SMALLINT NOT NULL, [ColorID] INT NOT NULL, [Extra] BIT NOT NULL, [Alternate] BIT NOT NULL, [MatchID] TINYINT NOT NULL, [Counterpart] BIT NOT NULL, CONSTRAINT [FK_BSP_Item] FOREIGN KEY (ItemType,ItemID) REFERENCES Bricklink.Item_List(ItemType,Number)); CREATE NONCLUSTERED INDEX [IX_BSP_Item] ON [bricklink].[Set_Parts](SetNum, [ItemType], [ItemID], ColorID);")

                'BrickLink Inventory
                DoSql(conn, "CREATE TABLE [Bricklink].[Inventories] ([InventoryID] INT NOT NULL, [ItemType] VARCHAR(15) NULL,[ItemNum] VARCHAR(25) NOT NULL, [ColorID] SMALLINT NOT NULL, [Cond] CHAR NOT NULL, [LocationName] NVARCHAR(max) NULL, [LocationID] INT NULL, [Qty] SMALLINT NULL, [Description] NVARCHAR(max) NULL, [Completeness] CHAR NULL, [Discount] TINYINT NOT NULL, [Stockroom] CHAR (1) NULL, [Bulk] SMALLINT NULL, [Reserve] NCHAR(10) NULL, [Price] NUMERIC(9,4) NOT NULL, CONSTRAINT PK_BI PRIMARY KEY (InventoryID), CONSTRAINT [FK_BI_ColorID] FOREIGN KEY (ColorID) REFERENCES Bricklink.Color_List(ColorID)); CREATE INDEX [IX_BI_ItemNum] ON [Bricklink].[Inventories] (ItemNum);")
                DoSql(conn, "CREATE TABLE [Bricklink].[Inventory_Log] ([Timestamp] DATETIME2 (7) NOT NULL, [ChangeType] CHAR (3) NOT NULL, [ItemType] VARCHAR (15) NOT NULL, [ItemNum] VARCHAR (25) NOT NULL, [ColorID] INT NOT NULL, [Cond] CHAR (1) NOT NULL, [Qty] SMALLINT NOT NULL, [OldInventory] INT NULL, [NewInventory] INT NULL, [FieldChanged] VARCHAR (25) NULL, [OldValue] NVARCHAR (750) NULL, [NewValue] NVARCHAR (750) NULL);")

                'Price Setting
                DoSql(conn, "CREATE SCHEMA selling;")
                ' ItemID is a TINYINT identity starting at 1, so at most 255 IDs can be generated;
                ' Inventory.Transactions.Item references it with the same type.
                DoSql(conn, "CREATE TABLE [Selling].[Item_List] ( [ItemID] TINYINT IDENTITY (1, 1) NOT NULL, [Item_Name] VARCHAR (50) NOT NULL, [Vendor] VARCHAR (50) NULL, [Quantity] SMALLINT NULL, [Price] NUMERIC (8, 4) NOT NULL, [Category] VARCHAR (25) NOT NULL, [Active] BIT DEFAULT 1 NOT NULL, [Notes] VARCHAR (255) NULL, [Created] DATE NOT NULL, PRIMARY KEY CLUSTERED ([ItemID] ASC));")
                ' Rows are keyed by (Strategy, Priority). In Price_Strategy_Query, each row's day
                ' counts, flags, country filters and PctModifier give one StrategyPrice per item,
                ' and a NULL day count turns its term off.
                DoSql(conn, "CREATE TABLE [Selling].[Price_Strategies] ([Strategy] TINYINT NOT NULL, [Priority] TINYINT NOT NULL, [SalesAvgDays] SMALLINT NULL, [SalesWtdAvgDays] SMALLINT NULL, [StockAvg] BIT DEFAULT ((0)) NOT NULL, [StockWtdAvg] BIT DEFAULT ((0)) NOT NULL, [PartOutMult] NUMERIC (2, 1) NULL, [TrendDays] SMALLINT NULL, [MinStockFloor] BIT DEFAULT ((0)) NOT NULL, [SellerCy] VARCHAR (50) NULL, [BuyerCy] VARCHAR (50) NULL, [PctModifier] TINYINT DEFAULT ((100)) NOT NULL, [Cond] CHAR (1) NULL, PRIMARY KEY CLUSTERED ([Strategy] ASC, [Priority] ASC) );")
                ' The four seed rows of strategy 1, read in column order: priority 1 averages 182
                ' days of sales at 100 percent, and priority 2 takes the stock average price at 99
                ' percent. Priorities 3 and 4 repeat those two at 75 percent with Cond 'N'. All
                ' four set MinStockFloor to 1.
                DoSql(conn, "INSERT INTO Selling.Price_Strategies VALUES(1,1,182,null,0,0,null,null,1,null,null,100,null),(1,2,null,null,1,0,null,null,1,null,null,99,null),(1,3,182,null,0,0,null,null,1,null,null,75,'N'),(1,4,null,null,1,0,null,null,1,null,null,75,'N');")
                DoSql(conn, "CREATE TABLE [Selling].[Fees] ([Priority] TINYINT NOT NULL PRIMARY KEY, [FeeName] NVARCHAR(25) NOT NULL, [FeeType] CHAR NOT NULL, [PaymentMethod] NVARCHAR(25) NULL, [Percentage] NUMERIC(4, 2) NOT NULL, [Fixed] NUMERIC(6, 4) NOT NULL, [Enabled] BIT NOT NULL DEFAULT 1);")
                ' Every fee has a percentage and a fixed part. The first row is FeeType 'S' with 3
                ' percent and nothing fixed, and the others are FeeType 'P' tied to a
                ' PaymentMethod, for example 2.9 percent plus 0.30.
                DoSql(conn, "INSERT INTO Selling.Fees VALUES (1,'BrickLink','S',null,3,0,1),(2,'PayPal','P','PayPal',2.9,.3,1),(3,'Paypal Micropayments','P','Micropayment',5,.05,1),(4,'Stripe','P','Stripe',2.9,.3,1);")
                ' The table has the columns of Price_Strategy_Query without Priority, Sales and
                ' Units. Because PriceDate is not in its key, it holds one stored result per item,
                ' color and condition.
                DoSql(conn, "CREATE TABLE [Selling].[Price_Strategy_Table] ([ItemType] VARCHAR (10) NOT NULL, [ItemNo] VARCHAR (25) NOT NULL, [Color] INT NOT NULL, [Cond] CHAR (1) NOT NULL, [StrategyPrice] NUMERIC (9, 4) NULL, [Stockfloor] NUMERIC (9, 4) NULL, [PriceDate] DATE NOT NULL, CONSTRAINT [PK_Price_Strategy_Table] PRIMARY KEY ([ItemType], [ItemNo], [Color], [Cond]));")
                DoSql(conn, "CREATE TABLE [Selling].[Price_Overrides] ([ItemType] VARCHAR(25) NOT NULL, [ItemNum] VARCHAR(25) NOT NULL, [ColorID] SMALLINT NOT NULL, [Cond] CHAR NOT NULL, [Price] MONEY NOT NULL, PRIMARY KEY ([ItemType], [ItemNum], [ColorID], [Cond]), CONSTRAINT [FK_BPO_Color] FOREIGN KEY (ColorID) REFERENCES Bricklink.Color_List(ColorID));")
                DoSql(conn, "CREATE TABLE [Selling].[tmp_Sales_History] ([Qty] INT NOT NULL, [UnitPrice] NUMERIC(9, 4) NOT NULL, [SellerCy] CHAR(2) NOT NULL, [BuyerCy] CHAR(2) NOT NULL, [OrderDate] DATE NOT NULL);")

                'Inventory Management
                DoSql(conn, "CREATE SCHEMA inventory;")
                DoSql(conn, "CREATE TABLE [Inventory].[Batches] ([BatchID] SMALLINT PRIMARY KEY IDENTITY NOT NULL, [BatchDate] DATE NOT NULL, [BatchName] VARCHAR (255) NOT NULL, [Price] MONEY NULL, [Seller] VARCHAR (255) NULL, [Source] VARCHAR (255) NULL, [Active] BIT NOT NULL DEFAULT 1);")
                ' A VALUES list without column names works because the identity column is skipped.
                ' In the new table this first batch gets BatchID 1, and CURRENT_TIMESTAMP is cut
                ' to a date.
                DoSql(conn, "INSERT INTO Inventory.Batches VALUES(CURRENT_TIMESTAMP,'My Personal Collection',null,null,null,1);")
                ' The unique index on LocationName is filtered to rows linked to neither a set nor
                ' an order. Free locations therefore cannot share a name, while set copies and
                ' order boxes may repeat one.
                DoSql(conn, "CREATE TABLE [Inventory].[Locations] ([LocationID] INT IDENTITY (1, 1) NOT NULL, [LocationName] NVARCHAR (850) NULL, [LinkedToSet] VARCHAR (25) NULL, [LinkedToCopy] TINYINT NULL, [LinkedToOrder] BIGINT NULL, [Cond] CHAR (1) NULL, [LongDescription] NVARCHAR (2000) NULL, [Source] NVARCHAR (500) NULL, [Created] DATE DEFAULT (getdate()) NULL, [Deleted] DATE NULL, [Discount] SMALLINT DEFAULT ((0)) NOT NULL, [Defaultable] BIT DEFAULT ((1)) NOT NULL, [LastAudit] DATE NULL, [State] SMALLINT DEFAULT ((1)) NOT NULL, PRIMARY KEY CLUSTERED ([LocationID] ASC), CONSTRAINT [FK_IL_Order] FOREIGN KEY ([LinkedToOrder]) REFERENCES [Bricklink].[Order_List] ([OrderID])); CREATE UNIQUE NONCLUSTERED INDEX [Idx_IL_Name] ON [Inventory].[Locations]([LocationName] ASC) WHERE ([LinkedToSet] IS NULL AND [LinkedToOrder] IS NULL); CREATE INDEX [Idx_IL_Sets] ON [inventory].[Locations] ([LinkedToSet],[LinkedToCopy]);")
                ' LocationID becomes 1 as the first identity value, and Created, Discount and
                ' Defaultable take their defaults. State 12289 includes the 4096 bit that the set
                ' and fill-in views test.
                DoSql(conn, "INSERT INTO Inventory.Locations (LocationName, Cond, LongDescription, State) VALUES ('Box 01 - My First Location','U','Right-Click to Edit!',12289);")
                ' Inventories was created before Locations existed, so its LocationID key can only
                ' be added here.
                DoSql(conn, "ALTER TABLE [Bricklink].[Inventories] ADD CONSTRAINT [FK_BI_LocID] FOREIGN KEY (LocationID) REFERENCES Inventory.Locations(LocationID);")
                ' The CHECK limits LinkType to 'I', 'C' or 'S'. LinkedTo is text for every kind,
                ' so category IDs are matched as strings, and the default-locations view casts
                ' CatID to varchar(5) for that. The clustered index starts with LinkType and
                ' LinkedTo to suit those lookups.
                DoSql(conn, "CREATE TABLE [Inventory].[Location_Map] ([LocationID] INT NOT NULL, [LinkType] VARCHAR (1) NOT NULL, [LinkedTo] VARCHAR (25) NOT NULL, [ColorID] SMALLINT NOT NULL, CONSTRAINT [FK_ILM_ToLoc] FOREIGN KEY ([LocationID]) REFERENCES [Inventory].[Locations] ([LocationID]), CONSTRAINT [FK_Inventory_Location_Map_ToColor] FOREIGN KEY ([ColorID]) REFERENCES [Bricklink].[Color_List] ([ColorID]), CONSTRAINT [CK_Inventory_Location_Map_Column] CHECK ([LinkType]='I' OR [LinkType]='C' OR [LinkType]='S')); CREATE CLUSTERED INDEX [IX_ILM_Primary] ON [Inventory].[Location_Map]([LinkType] ASC, [LinkedTo] ASC, [ColorID] ASC);")
                ' Each view that reads Item_History sums QtyFound per location, item and color, so
                ' a stock figure is the total of all rows for that key. The composite key to
                ' Item_List requires the full type name such as 'PART', which the import converts
                ' to.
                DoSql(conn, "CREATE TABLE [Inventory].[Item_History] ([Timestamp] DATETIME2 (7) NOT NULL, [BatchID] SMALLINT NULL, [LocationID] INT NOT NULL, [ItemType] VARCHAR(25) NOT NULL, [ItemNum] VARCHAR (50) NOT NULL, [ColorID] SMALLINT NOT NULL, [QtyFound] SMALLINT NOT NULL, CONSTRAINT [FK_IIH_Location] FOREIGN KEY ([LocationID]) REFERENCES [Inventory].[Locations] ([LocationID]), CONSTRAINT [FK_IIH_ItemNum] FOREIGN KEY ([ItemType],[ItemNum]) REFERENCES [Bricklink].[Item_List] ([ItemType],[Number]), CONSTRAINT [FK_IIH_ColorID] FOREIGN KEY ([ColorID]) REFERENCES [Bricklink].[Color_List] ([ColorID]),  CONSTRAINT [FK_IIH_Batch] FOREIGN KEY (BatchID) REFERENCES Inventory.Batches(BatchID)); CREATE INDEX [Idx_IIH_LocItem] ON [inventory].[Item_History] (LocationID, ItemType, ItemNum, ColorID);")
                DoSql(conn, "CREATE TABLE [Inventory].[Transactions] ([TransID] INT IDENTITY (1, 1) NOT NULL, [TransDate] DATE NOT NULL, [BatchID] SMALLINT NULL, [OrderID] BIGINT NULL, [Category] NVARCHAR (75) NOT NULL, [Transactee] NVARCHAR (100) NULL, [Amount] NUMERIC (8, 4) NOT NULL, [Item] TINYINT NULL, [Quantity] NUMERIC(7,2) NULL, [Description] NVARCHAR (500) NULL, PRIMARY KEY CLUSTERED ([TransID] ASC), CONSTRAINT [FK_IT_Batch] FOREIGN KEY ([BatchID]) REFERENCES [Inventory].[Batches] ([BatchID]), CONSTRAINT [FK_IT_OrderID] FOREIGN KEY ([OrderID]) REFERENCES [Bricklink].[Order_List] ([OrderID]), CONSTRAINT [FK_IT_Item] FOREIGN KEY ([Item]) REFERENCES [Selling].[Item_List] ([ItemID]));")
                DoSql(conn, "CREATE TABLE [Inventory].[Condition_List] ([Cond] CHAR (1) NOT NULL, [BLCond] CHAR (1) NOT NULL, [BLComp] CHAR (1) NULL, [Desc] NVARCHAR (50) NULL, [ColorInt] INT NULL, PRIMARY KEY CLUSTERED ([Cond] ASC));")
                ' Filler 'F' and Used 'U' both map to BLCond 'U', and New 'N' maps to 'N'; views
                ' go through this table to turn a location's Cond into a BLCond.
                DoSql(conn, "INSERT INTO Inventory.Condition_List VALUES('F','U',null,'Filler',-8355776),('U','U',null,'Used',-4144960),('N','N',null,'New',-16711681);")

                'Logging
                DoSql(conn, "CREATE SCHEMA log;")
                DoSql(conn, "CREATE TABLE [Log].[Table_Updates] ([TableName] VARCHAR(50) NOT NULL PRIMARY KEY, [LastUpdated] DATETIME2 NOT NULL);")
                DoSql(conn, "CREATE TABLE [Log].[Catalog_Changes] ([Table] VARCHAR(100) Not NULL, [PK] VARCHAR(25) Not NULL, [Field] VARCHAR(100) Not NULL, [OldVal] NVARCHAR(500) NULL, [NewVal] NVARCHAR(500) NULL, [Updated] DATETIME2 Not NULL); CREATE INDEX [IX_LCC_Table] On [Log].[Catalog_Changes] ([Table]); CREATE INDEX [IX_LCC_PK] On [Log].[Catalog_Changes] (PK);")
                DoSql(conn, "CREATE TABLE [Log].[Set_Inv_Changes] ([SetID] VARCHAR(50) Not NULL, [ItemType] VARCHAR(25) Not NULL, [ItemNum] VARCHAR(50) Not NULL, [ColorID] SMALLINT Not NULL, [Spare] BIT Not NULL, [OldQty] SMALLINT NULL, [NewQty] SMALLINT NULL, [Updated] DATETIME Not NULL); CREATE INDEX [IX_LSIC] On [Log].[Set_Inv_Changes] ([SetID], [ItemType], [ItemNum], [ColorID], [Spare])")
                DoSql(conn, "CREATE TABLE [Log].[Bricklink_Order_Changes] ([OrderID] BIGINT Not NULL, [Field] VARCHAR(100) NULL, [OldVal] NVARCHAR(500) NULL, [NewVal] NVARCHAR(500) NULL, [Updated] Date NULL, CONSTRAINT [FK_BOC_Order] FOREIGN KEY (OrderID) REFERENCES Bricklink.Order_List(OrderID));")

                'Constraint Handling
                DoSql(conn, "Select TOP 2000 IDENTITY(INT,1,1) As Num into [dbo].[Count] FROM sys.objects s1 CROSS JOIN sys.objects s2;")
                ' The Count table made just above numbers rows 1 to 2000 with IDENTITY in SELECT
                ' INTO over a cross join of sys.objects with itself. That is enough once
                ' sys.objects has 45 rows, since 45 × 45 = 2025. LM_Constraints is filled at the
                ' end of this method.
                DoSql(conn, "CREATE TABLE [dbo].[LM_Constraints] ([act] VARCHAR(10) Not NULL, [RefTable] VARCHAR(50) Not NULL, [cmd] VARCHAR(255) Not NULL);")

                'Rebrickable Import
                DoSql(conn, "CREATE SCHEMA rebrickable;")
                DoSql(conn, "CREATE TABLE [Rebrickable].[Theme_List] ([ThemeID] BIGINT Not NULL, [ThemeName] VARCHAR (50) NULL, [ThemeParent] BIGINT NULL, PRIMARY KEY CLUSTERED ([ThemeID] ASC));")
                DoSql(conn, "CREATE TABLE [Rebrickable].[Set_List] ([SetNum] VARCHAR (25) Not NULL, [SetName] VARCHAR (255) NULL, [Release] SMALLINT NULL, [ThemeID] BIGINT Not NULL, [Pieces] SMALLINT Not NULL, PRIMARY KEY CLUSTERED ([SetNum] ASC), CONSTRAINT [FK_SL_ThemeID] FOREIGN KEY ([ThemeID]) REFERENCES [Rebrickable].[Theme_List] ([ThemeID]));")

                'Views
                DoSql(conn, "CREATE VIEW Bricklink.Category_Query As Select c0.*, iif(coalesce(c1.CatID,c0.Catid)<>c0.CatID,c1.CatID,null) DecorOf, iif(coalesce(c2.CatID,c0.Catid)<>c0.CatID,c2.CatID,null) ChildOf, iif(cX.Category_ID Is null, 1,0) Theme FROM Bricklink.Category_List c0 LEFT JOIN (Select DISTINCT Category_ID, ItemType FROM Bricklink.Item_List WHERE ItemType='PART') cX on c0.CatID=cX.Category_ID LEFT JOIN Bricklink.Category_List c1 on replace(replace(c0.CategoryName,', Decorated',''),', Decor.','')=c1.CategoryName LEFT JOIN Bricklink.Category_List c2 on c2.CategoryName+',' = LEFT(c0.CategoryName,CHARINDEX(', ',c0.CategoryName));")
                ' Category_Query, created just above, adds three columns to each category. DecorOf
                ' is the category whose name equals this one with ', Decorated' or ', Decor.'
                ' removed, so 'Brick, Decorated' points to 'Brick'. ChildOf is the category named
                ' by the text before the first ', ', so 'Brick, Round' also points to 'Brick'.
                ' Theme is 1 when no PART item uses the category. A link is NULL when the match is
                ' the category itself or there is no match.
                DoSql(conn, "CREATE VIEW [dbo].[Sets_Owned_Query] AS SELECT l.LinkedToSet AS SetNum, SetsOwned.NumOwned, l.LinkedToCopy AS CopyNum, l.Source AS Batch, i.Category_ID, l.State, l.LocationID FROM [Inventory].[Locations] l JOIN [Bricklink].[Item_List] i ON i.ItemType='SET' AND l.LinkedToSet=i.Number LEFT JOIN (SELECT [LinkedToSet], count(DISTINCT LinkedToCopy) AS NumOwned FROM [Inventory].[Locations] GROUP BY LinkedToSet HAVING LinkedToSet Is Not Null) AS SetsOwned ON l.LinkedToSet = SetsOwned.LinkedToSet GROUP BY l.LinkedToSet, SetsOwned.NumOwned, l.LinkedToCopy, l.Source, i.Category_ID, l.State, l.LocationID;")
                ' Lots counts and Pieces sums the Set_Parts lines that are not extra, alternate or
                ' counterpart. When a set has no such lines, Pieces falls back to the Rebrickable
                ' Set_List count.
                DoSql(conn, "CREATE VIEW Bricklink.Set_Query AS SELECT i.*, c.CategoryName, p.Lots, Coalesce(p.Pieces, s.Pieces) Pieces FROM Bricklink.Item_List i JOIN Bricklink.Category_List c on i.Category_ID=c.CatID LEFT JOIN Rebrickable.Set_List s on i.Number=s.SetNum LEFT JOIN (SELECT SetNum, sum(Qty) Pieces, count(1) Lots FROM Bricklink.Set_Parts WHERE Extra=0 AND Alternate=0 AND Counterpart=0 GROUP BY SetNum) p on i.Number=p.SetNum WHERE i.ItemType='SET';")

                'Parts Inventory
                DoSql(conn, "CREATE VIEW [dbo].[Parts_Inventory_Owned_Parts_Query] AS " &
                    "WITH bsp AS (SELECT *, Qty-iif(AssyParent is null,sum(iif(AssyParent is not null,Qty,0)) OVER (PARTITION BY SetNum, ItemType, ItemID, ColorID, Counterpart),0) AdjQty FROM (SELECT *, null AssyParent, null AssyColor FROM Bricklink.Set_Parts UNION SELECT s.SetNum, p.ItemType, p.ItemID, s.Qty*p.Qty Qty, iif(p.ColorID=0,s.ColorID,p.ColorID) ColorID, p.Extra, p.Alternate, p.MatchID, 1-s.Counterpart Counterpart, s.ItemID AssyParent, S.ColorID AssyColor FROM Bricklink.Set_Parts s JOIN Bricklink.Set_Parts p on s.ItemID=p.SetNum WHERE s.Extra=0 ) x) " &
                    "SELECT bsq.CategoryName ThemeName, bsq.Name SetName, bsq.Name + iif(Copies>1,' (#' + ltrim(str(LinkedToCopy)) + ')','') AS Set_Name, cat.CategoryName CatName, i.Name ItemName, " &
                        "col.ColorName, /*coalesce(h.InvPcs,0) Qty_Owned, */ 1.0*bsp.Qty/sum(bsp.Qty) OVER (PARTITION BY l.LinkedToSet, l.LinkedToCopy, bsp.ItemType, bsp.ItemID, bsp.ColorID)*coalesce(h.InvPcs,0) Qty_Owned, bsp.Qty Total_in_Set, (1-(bsp.Extra|bsp.Alternate|bsp.Counterpart))*bsp.Qty Total_Req, AdjQty, " &
                        "l.LinkedToSet SetNum, l.LinkedToCopy CopyNum, bsp.ItemType, bsp.ItemID ItemNum, bsp.ColorID, cat.CatID, " &
                        "SUM((1-(bsp.Extra|bsp.Alternate|bsp.Counterpart))*bsp.Qty) OVER (PARTITION BY l.LinkedToSet, l.LinkedToCopy) AS TotalPcs, bsq.Pieces, " &
                        "SUM(InvPcs) OVER (PARTITION BY l.LinkedToSet, l.LinkedToCopy) AS FoundPcs, " &
                        "1.0*SUM(InvPcs) OVER (PARTITION BY l.LinkedToSet, l.LinkedToCopy)/SUM((1-(bsp.Extra|bsp.Alternate|bsp.Counterpart))*bsp.Qty) OVER (PARTITION BY l.LinkedToSet, l.LinkedToCopy) AS PctComplete, " &
                        "col.ColorCode RGB, h.LocationID, " &
                        "itP.ItemType ParentType, itP.Number ParentID, colP.ColorID ParentColorID, colP.ColorName ParentColorName, itP.Name ParentName, catP.CatID ParentCatID, catP.CategoryName ParentCatName " &
                    "FROM (SELECT LinkedToSet, LinkedToCopy, ',' + STRING_AGG(LocationID,',') + ',' Locs, count(1) OVER (PARTITION BY LinkedToSet) Copies FROM Inventory.Locations WHERE LinkedToSet is not null AND (State & 4096)>0 GROUP BY LinkedToSet, LinkedToCopy) l " &
                        "JOIN Bricklink.Set_Query bsq on l.LinkedToSet=bsq.Number " &
                        "JOIN bsp on l.LinkedToSet=bsp.SetNum AND bsp.Extra=0 " &
                        "JOIN Bricklink.Item_List i on bsp.ItemType=i.ItemType AND bsp.ItemID=i.Number " &
                        "JOIN Bricklink.Category_List cat on i.Category_ID=cat.CatID " &
                        "JOIN Bricklink.Color_List col on bsp.ColorID=col.ColorID " &
                        "LEFT JOIN (SELECT LocationID, ItemType, ItemNum, ColorID, sum(QtyFound) as InvPcs FROM Inventory.Item_History GROUP BY LocationID, ItemType, ItemNum, ColorID) as h ON l.Locs like concat('%,',h.locationID,',%') AND h.ItemType=bsp.ItemType AND h.ItemNum=bsp.ItemID AND h.ColorID=bsp.ColorID " &
                        "LEFT JOIN Bricklink.Set_Parts bspA on bsp.Alternate>bspA.Alternate AND bsp.MatchID=bspA.MatchID AND bsp.SetNum=bspA.SetNum " &
                        "LEFT JOIN Bricklink.Set_Parts bspC on bsp.Counterpart>bspC.Counterpart AND bsp.SetNum=bspC.SetNum AND bsp.ItemType=bspC.ItemType AND bsp.ItemID like bspC.ItemID + 'pb%' AND bsp.ColorID=bspC.ColorID " &
                        "JOIN Bricklink.Item_List itP on coalesce(AssyParent, bspC.ItemID, bspA.ItemID, bsp.ItemID)=itP.Number " &
                        "JOIN Bricklink.Category_List catP on itP.Category_ID=catP.CatID " &
                        "JOIN Bricklink.Color_List colP on coalesce(AssyColor, bspC.ColorID, bspA.ColorID, bsp.ColorID)=colP.ColorID " &
                    "WHERE AdjQty>0;")
                ' Parts_Inventory_Owned_Parts_Query gives one row per part line of each owned set
                ' copy whose location State has the 4096 bit. Its Qty_Owned splits found pieces
                ' across lines by quantity: lines of 2 and 6 with 4 found get 1 and 3. Here
                ' NetPctOwned is the owned share within each parent item and color, and Complete =
                ' sum(NetPctOwned*Total_Req)/sum(Total_Req). A group needing 4 with 3 owned scores
                ' 0.75. NULLIF turns a zero divisor into NULL, and coalesce makes that term 0.
                DoSql(conn, "CREATE VIEW [dbo].[Percent_Owned_Query] AS SELECT SetNum, CopyNum, Set_Name, SUM(NetPctOwned*Total_Req) AS Owned, SUM(Total_Req) AS Total, 1.0*SUM(NetPctOwned*Total_Req)/SUM(Total_Req) AS Complete, Sum(IIf(CatName not like 'Mini%',NetPctOwned*Total_Req,0)) AS Non_Minifig_Found, Sum(IIf(CatName not like 'Mini%',Total_Req,0)) AS Non_Minifig_Total, 1.0*Sum(IIf(CatName not like 'Mini%',NetPctOwned*Total_Req,0))/Sum(IIf(CatName not like 'Mini%',Total_Req,0)) AS [Non_Minifig_%] FROM (" &
                    "SELECT *,coalesce(1.0*sum(iif(Total_Req=0,Qty_Owned,0)) OVER (PARTITION BY SetNum, CopyNum, ParentID, ParentColorID)/NULLIF(sum(iif(ParentID like '%c[0-9][0-9]' or ParentType='MINIFIG',iif(Total_Req=0,Total_In_Set,0),iif(Total_Req>0,Total_In_Set,0))) OVER (PARTITION BY SetNum, CopyNum, ParentID, ParentColorID),0),0) + coalesce(1.0*sum(iif(Total_Req>0,Qty_Owned,0)) OVER (PARTITION BY SetNum, CopyNum, ParentID, ParentColorID)/nullif(sum(iif(Total_Req>0,Total_In_Set,0)) OVER (PARTITION BY SetNum, CopyNum, ParentID, ParentColorID),0),0) NetPctOwned " &
                    "FROM Parts_Inventory_Owned_Parts_Query) opq " &
                    "WHERE CatID not in (990,160) /*Tools, Stickers*/ " &
                    "GROUP BY SetNum, CopyNum, Set_Name;")

                ' The view totals QtyFound per location, item and color, and HAVING drops keys
                ' whose rows net to zero, so +5 and −5 leave no row. IsDecor is 1 when the item's
                ' category has a DecorOf in Category_Query. Condition_List is LEFT joined, so a
                ' location with an unlisted Cond still appears with a NULL BLCond.
                DoSql(conn, "CREATE VIEW [dbo].[Inventory_by_Location] AS " &
                "SELECT IIH.LocationID, Loc.[LocationName], IIH.ColorID, CL.ColorName, IL.Category_ID AS PartCat, " &
                    "IIH.ItemType, IIH.ItemNum, IL.Name ItemName, Loc.Cond, c.BLCond, Sum(IIH.QtyFound) AS Qty, iif(DecorOf is null,0,1) AS IsDecor, " &
                    "Loc.State, Loc.LinkedToSet, Loc.LinkedToCopy, Loc.LinkedToOrder " &
                    "FROM [Inventory].[Item_History] AS IIH " &
                    "JOIN [Bricklink].[Color_List] AS CL ON CL.ColorID = IIH.ColorID " &
                    "JOIN [Bricklink].[Item_List] AS IL ON IL.ItemType=IIH.ItemType AND IL.Number = IIH.ItemNum " &
                    "JOIN Bricklink.Category_Query AS cat on IL.Category_ID=cat.CatID " &
                    "JOIN [Inventory].[Locations] AS Loc ON Loc.LocationID = IIH.LocationID " &
                    "LEFT JOIN [Inventory].[Condition_List] AS c on Loc.Cond=c.Cond " &
                    "GROUP BY IIH.LocationID, Loc.[LocationName], IIH.ColorID, CL.ColorName, IL.Category_ID, IIH.ItemType" & ", IIH.ItemNum, IL.ItemType, IL.Name, Loc.Cond, c.BLCond, iif(DecorOf is null,0,1), " &
                    "Loc.State, Loc.LinkedToSet, Loc.LinkedToCopy, Loc.LinkedToOrder " &
                    "HAVING Sum(IIH.QtyFound)<>0;")

                'Shopping List (Item not found in Sets, Inventory is not on a Set, and InvQty<SetReqQty)
                DoSql(conn, "CREATE VIEW [dbo].[Available_Fill_In_Parts] AS SELECT opq.set_Name, setloc.LocationID Set_Loc, opq.PctComplete, opq.CatName Part_Category, opq.ItemName, opq.ColorName, opq.Qty_Owned, opq.Total_in_Set, loc.LocationName, ibl.Qty QtyFound, loc.LocationID, opq.ItemType, opq.ItemNum, opq.ColorID, setloc.Cond SetCond, loc.Cond ItemCond FROM Parts_Inventory_Owned_Parts_Query opq JOIN Inventory.Locations setloc on opq.SetNum=setloc.LinkedToSet AND opq.CopyNum=setloc.LinkedToCopy JOIN Inventory_by_Location ibl on opq.ItemType=ibl.ItemType AND opq.ItemNum=ibl.ItemNum AND opq.ColorID=ibl.ColorID JOIN Inventory.Locations loc on ibl.LocationID=loc.LocationID WHERE Qty_Owned<Total_in_Set AND loc.LinkedToSet is null AND loc.LinkedToOrder is null AND loc.State & 4096>0;")

                'Loc AND map AND color for selected item
                DoSql(conn, "CREATE VIEW [dbo].[Inventory_Item_Default_Locations] AS WITH parent as (SELECT IL.Number ItemID, IL.Name ItemName, c.CatID, coalesce(IP.Number,IL.Number) AS PrimaryID " &
                    "FROM [Bricklink].[Item_List] AS IL " &
                    "JOIN Bricklink.Category_Query AS c on IL.Category_ID=c.CatID " &
                    "LEFT JOIN [Bricklink].[Item_List] AS IP ON iif(c.DecorOf is null,IL.Number,left(IL.Number,charindex('pb',IL.Number+'pb')-1)) = IP.Number AND IL.ItemType=IP.ItemType) " &
                "SELECT ppq.ItemID, ppq.ItemName, ppq.CatID, cat.CategoryName CatName, coalesce(InvLocC.Cond,InvLocI.Cond) Cond, InvLocI.LocationID AS ItemLoc, InvLocI.[LocationName] AS [Item_Loc], ILMc.LocationID AS CatLoc, InvLocC.[LocationName] AS [Cat_Loc], iif(InvLocI.LocationID is null,-1,ILMi.ColorID) ColorID, iif(InvLocI.LocationID is null,'[Unknown]',c.ColorName) ColorName " &
                    "FROM parent ppq " &
                    "LEFT JOIN Bricklink.Category_Query cat on cat.CatID=ppq.CatID " &
                    "CROSS JOIN Inventory.Condition_List cl " &
                    "LEFT JOIN Inventory.Location_Map ILMc " &
                    "JOIN Inventory.Locations InvLocC on ILMc.LocationID=InvLocC.LocationID " &
                        "ON cast(cat.[CatID] as varchar(5))=LinkedTo AND InvLocC.Cond=cl.Cond " &
                    "LEFT JOIN Inventory.Location_Map ILMi " &
                    "JOIN Inventory.Locations InvLocI ON ILMi.LocationID = InvLocI.LocationID " &
                        "ON ppq.PrimaryID = ILMi.LinkedTo AND InvLocI.Cond=cl.Cond " &
                    "LEFT JOIN [Bricklink].[Color_List] c ON ILMi.ColorID = c.ColorID " &
                    "WHERE Coalesce(ILMi.LinkType,'I')='I' AND Coalesce(ILMc.LinkType,'C')='C' AND Coalesce(InvLocC.Cond,InvLocI.Cond)=coalesce(InvLocI.Cond,InvLocC.Cond);")

                'Order Query for "To Box" button
                DoSql(conn, "CREATE VIEW [dbo].[Order_Items_Query] AS " &
                "SELECT BLOrders.OrderID, LocOrder.LocationID AS OrderLoc, BLOrders.ShipName, OrderItems.ItemType, OrderItems.ItemNum, " &
                    "BLItems.Name, OrderItems.ColorID, BLColors.ColorName, OrderItems.Cond, " &
                    "OrderItems.Qty, OrderItems.UnitPrice, OrderItems.Location, LocItem.LocationID, " &
                    "LocItem.Cond LocCond, BLOrders.Status " &
                "FROM [Bricklink].[Order_Items] AS OrderItems " &
                    "JOIN [Bricklink].[Order_List] AS BLOrders ON OrderItems.OrderID = BLOrders.OrderID " &
                    "JOIN [Bricklink].[Color_List] AS BLColors ON OrderItems.ColorID = BLColors.ColorID " &
                    "JOIN [Bricklink].[Item_List] AS BLItems ON OrderItems.ItemType = BLItems.ItemType AND OrderItems.ItemNum = BLItems.Number " &
                    "LEFT JOIN ([Inventory].[Locations] AS LocItem JOIN Inventory.Condition_List c on LocItem.Cond=c.Cond) ON OrderItems.Location = LocItem.[LocationName] + iif(LocItem.LinkedToCopy is not null,concat(' (', LocItem.LinkedToCopy, ')'),'') AND OrderItems.Cond=c.BLCond " &
                    "JOIN [Inventory].[Locations] AS LocOrder ON BLOrders.OrderID = LocOrder.LinkedToOrder AND LocOrder.Cond=coalesce(LocItem.Cond,OrderItems.Cond) AND LocOrder.LinkedToSet is null;")

                ' Only the newest Price_Guide date per item, color and condition is used, and each
                ' row is paired with every Price_Strategies row. StrategyPrice adds four terms and
                ' scales them by PctModifier/100. The terms are the mean AvgPrice of sales within
                ' SalesAvgDays, the quantity-weighted WtdAvgPrice within SalesWtdAvgDays, and each
                ' stock average whose flag is 1. A NULL day count yields NULL, which coalesce
                ' makes 0. For seed priority 2 with StockAvgPrice 0.50: 0.50*99/100 = 0.495. A
                ' NULL strategy country matches any sales country.
                DoSql(conn, "CREATE VIEW [dbo].[Price_Strategy_Query] AS SELECT BPG.ItemType, BPG.ItemNo, BPG.Color, BPG.Cond, " &
                        "Priority, count(OrderDate) AS Sales, sum(bsh.TotalQty) AS Units, " &
                        "(coalesce(avg(case when OrderDate>=dateadd(day,-SalesAvgDays,getdate()) then bsh.AvgPrice END),0) + coalesce(sum(case when OrderDate>=dateadd(day,-SalesWtdAvgDays,getdate()) then bsh.WtdAvgPrice*bsh.TotalQty END)/sum(case when OrderDate>=dateadd(day,-SalesWtdAvgDays,getdate()) then bsh.TotalQty END),0) + BPG.StockAvgPrice*StockAvg + BPG.StockQtyAvgPrice*StockWtdAvg) * PctModifier/100 AS StrategyPrice, " &
                        "iif(MinStockFloor=1,StockMinPrice,9999) AS StockFloor, BPG.PriceDate " &
                    "FROM (SELECT *, MAX(PriceDate) OVER (PARTITION BY ItemNo, ItemType, Color, Cond) maxPriceDate FROM Bricklink.Price_Guide) bpg " &
                    "LEFT JOIN [Bricklink].[Sales_History_Agg] BSH on BSH.ItemNo=BPG.ItemNo AND BSH.Color=BPG.Color AND BSH.Cond=BPG.Cond " &
                    "CROSS JOIN Selling.Price_Strategies PS " &
                    "WHERE PriceDate=bpg.maxpricedate AND (bsh.SellerCy is null OR BSH.SellerCY like '%' + coalesce(PS.SellerCY,BSH.SellerCY) + '%' ) " &
                        "AND (bsh.BuyerCy is null OR BSH.BuyerCY like '%' + coalesce(PS.BuyerCY,BSH.BuyerCY) + '%' ) " &
                    "GROUP BY BPG.ItemType, BPG.ItemNo, BPG.Color, BPG.Cond, StockMinPrice, StockAvgPrice, StockQtyAvgPrice, Priority, " &
                        "StockAvg, StockWtdAvg, PctModifier, MinStockFloor, BPG.PriceDate;")

                ' The view gives the first and last timestamps and net QtyFound per batch,
                ' location, item, color and condition. Unlike Inventory_by_Location it inner-joins
                ' Condition_List, so locations with an unlisted Cond are left out, and it keeps
                ' zero totals.
                DoSql(conn, "CREATE VIEW [dbo].[Inventory_Item_History_Summary] AS SELECT Min(Timestamp) AS [First], Max(Timestamp) AS [Last], BatchID, h.LocationID, ItemType, ItemNum, ColorID, l.Cond, c.BLCond, State, Sum(QtyFound) AS QtyFound FROM [Inventory].[Item_History] h JOIN [Inventory].[Locations] l on h.LocationID=l.LocationID JOIN [Inventory].[Condition_List] c on l.Cond=c.Cond GROUP BY BatchID, h.LocationID, ItemType, ItemNum, ColorID, l.Cond, c.BLCond, State;")

                'Part Grouping for Set Ordering
                DoSql(conn, "CREATE VIEW Bricklink.Set_Parts_Query AS WITH bsp AS (SELECT *, Qty-iif(AssyParent is null,sum(iif(AssyParent is not null,Qty,0)) OVER (PARTITION BY SetNum, ItemType, ItemID, ColorID, Counterpart),0) AdjQty FROM (SELECT *, null AssyParent, null AssyColor FROM Bricklink.Set_Parts UNION SELECT s.SetNum, p.ItemType, p.ItemID, s.Qty*p.Qty Qty, iif(p.ColorID=0,s.ColorID,p.ColorID) ColorID, p.Extra, p.Alternate, p.MatchID, 1-s.Counterpart Counterpart, s.ItemID AssyParent, S.ColorID AssyColor FROM Bricklink.Set_Parts s JOIN Bricklink.Set_Parts p on s.ItemID=p.SetNum WHERE s.Extra=0) x), sp AS (SELECT bsp.SetNum, bsp.ItemType, bsp.ItemID, bsp.AdjQty Qty, bsp.ColorID, bsp.Extra, bsp.Alternate, bsp.MatchID, bsp.Counterpart, coalesce(AssyParent, coalesce(bspC.ItemID, coalesce(bspA.ItemID, bsp.ItemID))) Parent, coalesce(AssyColor, bsp.ColorID) ParentColor, count(1) OVER (PARTITION BY bsp.SetNum, coalesce(AssyColor, bsp.ColorID), bsp.Extra, coalesce(AssyParent, coalesce(bspC.ItemID, coalesce(bspA.ItemID, bsp.ItemID)))) GrpCt, sum(bsp.AdjQty) over (PARTITION BY bsp.SetNum, bsp.ItemType, bsp.ItemID, bsp.ColorID, bsp.Extra, bsp.Alternate, bsp.MatchID, bsp.COunterpart, bsp.AssyParent) SumQty FROM bsp LEFT JOIN Bricklink.Set_Parts bspC on bsp.Counterpart>bspC.Counterpart AND bsp.SetNum=bspC.SetNum AND bsp.ItemType=bspC.ItemType AND bsp.ItemID like bspC.ItemID + 'pb%' AND bsp.ColorID=bspC.ColorID LEFT JOIN Bricklink.Set_Parts bspA on bsp.Alternate>bspA.Alternate AND bsp.MatchID=bspA.MatchID AND bsp.SetNum=bspA.SetNum WHERE bsp.AdjQty>0), spid AS (SELECT SetNum,ParentColor, Extra, Parent, ROW_NUMBER() OVER (Order By SetNum, ParentColor, Extra, Parent) GroupID FROM sp GROUP BY SetNum,ParentColor, Extra, Parent) SELECT sp.*, spid.GroupID FROM sp JOIN spid on sp.SetNum=spid.SetNum AND sp.ParentColor=spid.ParentColor AND sp.Extra=spid.Extra AND sp.Parent=spid.Parent;")


            End If

            ' Set_Parts_Query, the last view above, shares its bsp CTE with
            ' Parts_Inventory_Owned_Parts_Query. A Set_Parts line whose ItemID is itself a SetNum
            ' adds its child lines one level down. Child quantities are multiplied (2 of an
            ' assembly holding 3 of a part gives 6), child color 0 takes the assembly's color, and
            ' Counterpart is flipped. AdjQty subtracts from each top-level line the quantity
            ' already supplied through assemblies, and lines left at 0 or below are dropped.
            ' GroupID numbers each set, parent color, Extra and parent.
            DoSql(conn, "TRUNCATE TABLE LM_Constraints;")
            ' LM_Constraints is emptied above and refilled on every call, outside the version
            ' check, so it lists the keys that exist when this method ends. Each foreign key gives
            ' a DROP row, plus an ADD row when both tables are user tables, and RefTable names the
            ' referenced table. FOR XML PATH joins the column names in constraint_column_id order,
            ' and STUFF removes the leading comma. FK_BSP_Item, for example, yields FOREIGN KEY
            ' ([ItemType],[ItemID]) pointing at Item_List ([ItemType],[Number]).
            DoSql(conn, "WITH tableSchema AS (SELECT t.object_id, s.Name + '.' + t.Name FullName, is_ms_shipped FROM sys.tables t JOIN sys.schemas s on t.schema_id=s.schema_id) " &
                "INSERT INTO LM_Constraints Select 'DROP' AS act, rt.FullName AS RefTable, ' ALTER TABLE ' + ct.FullName + ' DROP CONSTRAINT IF EXISTS ' + QUOTENAME(fk.name) + ';' AS cmd " &
                "FROM sys.foreign_keys AS fk " &
                "INNER JOIN tableSchema AS ct ON fk.parent_object_id = ct.[object_id] " &
                "INNER JOIN tableSchema AS rt ON fk.referenced_object_id=rt.object_id " &
                "UNION ALL " &
                "SELECT 'ADD' AS act, rt.FullName AS RefTable, " &
                    "' ALTER TABLE ' + ct.FullName + ' ADD CONSTRAINT ' + QUOTENAME(fk.name) + ' FOREIGN KEY (' + " &
                    "STUFF((SELECT ',' + QUOTENAME(c.name) " &
                        "FROM sys.columns AS c " &
                        "INNER JOIN sys.foreign_key_columns AS fkc ON fkc.parent_column_id = c.column_id AND fkc.parent_object_id = c.[object_id] " &
                        "WHERE fkc.constraint_object_id = fk.[object_id] " &
                        "ORDER BY fkc.constraint_column_id " &
                        "FOR XML PATH(N''), TYPE).value(N'.[1]', N'nvarchar(max)'), 1, 1, N'') + ') " &
                    "REFERENCES ' + rt.FullName + '(' + " &
                    "STUFF((SELECT ',' + QUOTENAME(c.name) " &
                        "FROM sys.columns AS c " &
                        "INNER JOIN sys.foreign_key_columns AS fkc ON fkc.referenced_column_id = c.column_id AND fkc.referenced_object_id = c.[object_id] " &
                        "WHERE fkc.constraint_object_id = fk.[object_id] " &
                        "ORDER BY fkc.constraint_column_id " &
                        "FOR XML PATH(N''), TYPE).value(N'.[1]', N'nvarchar(max)'), 1, 1, N'') + ');' " &
                "FROM sys.foreign_keys AS fk " &
                "INNER JOIN tableSchema AS rt ON fk.referenced_object_id = rt.[object_id] " &
                "INNER JOIN tableSchema AS ct ON fk.parent_object_id = ct.[object_id] " &
                "WHERE rt.is_ms_shipped = 0 AND ct.is_ms_shipped = 0;")

        End Using
    End Sub

    ''' <summary>
    ''' Checks that a database named BrickTracDB is registered on the server; if it is not, the user
    ''' is warned, the data folder is opened and the method returns. Otherwise it copies the older
    ''' tables into the new schema over one connection, parents before children, converting item
    ''' types and location maps along the way. It advances progBar by 17 in total, logs how many
    ''' older history items have no Bricklink match, and shows Frm_MapParts when any exist.
    ''' </summary>
    Public Sub ImportFromDB1(progBar As ProgressBar)
        Dim dt As DataTable
        Using cn As New SqlConnection(GetBaseConnectionString())
            ' This separate connection only checks that master's sysdatabases has a row with that
            ' name, and it is disposed before any copying starts.
            dt = GetTable(cn, "SELECT * FROM master.dbo.sysdatabases WHERE name='BrickTracDB'")
        End Using
        ' With no row, nothing can be read by three-part name, so the method stops before touching
        ' the new database.
        If dt.Rows.Count = 0 Then
            MsgBox("BrickTrac cannot find your existing database, even though it appears you've used BrickTrac before. BrickTrac will finish installing the latest version, but if you have inventory or batches saved, contact the developer for help.", MsgBoxStyle.Critical, "CANNOT FIND PREVIOUS DATABASE")
            ' Process.Start on a folder path hands it to the shell, which opens the folder for the
            ' user.
            System.Diagnostics.Process.Start(GetDataPath)
            Exit Sub
        End If

        ' Most inserts use SELECT * against a table of the same layout, so they depend on the
        ' older columns matching the new ones in count and order. Colors and categories go in
        ' before items, and items before set parts and history. Orders go in before order items,
        ' and batches and locations before inventories, transactions and history.
        Using conn As New SqlConnection(GetDBConnectionString(4 * 60))
            'Import Settings
            DoSql(conn, "DELETE FROM Settings;")
            ' Settings is emptied, including BuildDatabase's seeded rows, and refilled from the
            ' older table. Because (Profile, Setting) is the key, the DatabaseVer insert next
            ' assumes the copied rows hold no profile 1 DatabaseVer entry.
            DoSql(conn, "INSERT INTO Settings SELECT * FROM BrickTracDB.dbo.Settings;")
            DoSql(conn, "INSERT INTO Settings VALUES(1,'DatabaseVer','1');")

            'Import BL Lists
            DoSql(conn, "INSERT INTO Bricklink.Color_List SELECT * FROM BrickTracDB.dbo.Bricklink_Color_List;")
            DoSql(conn, "INSERT INTO Bricklink.Category_List SELECT * FROM BrickTracDB.dbo.Bricklink_Category_List;")
            DoSql(conn, "INSERT INTO Bricklink.Item_List SELECT * FROM BrickTracDB.dbo.Bricklink_Item_List;")
            ' progBar advances by 4, 1, 11 and 1 at fixed points, 17 in all. The ProgressBar.Value
            ' setter throws once a value passes Maximum, so the caller's starting value and
            ' Maximum must leave that much room.
            progBar.Value += 4 : progBar.Refresh()
            DoSql(conn, "INSERT INTO Bricklink.Set_Parts SELECT * FROM BrickTracDB.dbo.Bricklink_Set_Parts;")

            'Import BL Orders
            DoSql(conn, "INSERT INTO Bricklink.Order_List SELECT * FROM BrickTracDB.dbo.Bricklink_Order_List")
            DoSql(conn, "INSERT INTO Bricklink.Order_Items SELECT * FROM BrickTracDB.dbo.Bricklink_Order_Items;")
            DoSql(conn, "INSERT INTO Bricklink.Price_Guide SELECT * FROM BrickTracDB.dbo.Bricklink_Price_Guide;")
            progBar.Value += 1 : progBar.Refresh()
            DoSql(conn, "INSERT INTO Bricklink.Sales_History_Agg SELECT * FROM BrickTracDB.dbo.Bricklink_Sales_History_Agg;")
            progBar.Value += 11 : progBar.Refresh()

            'Seller controls (must follow BL Items Lists)
            DoSql(conn, "DELETE FROM Bricklink.Seller_Notes;")
            DoSql(conn, "INSERT INTO Bricklink.Seller_Notes SELECT * FROM BrickTracDB.dbo.Bricklink_Seller_Notes;")
            DoSql(conn, "UPDATE bricklink.Seller_Notes SET WhenField='ItemName', Condition=1, HasValue='(Sticker)' WHERE WhenField='Sticker' and Condition=2;")

            'Import Inventory Batches
            DoSql(conn, "SET IDENTITY_INSERT Inventory.Batches ON;
                             DELETE FROM Inventory.Batches;
                             INSERT INTO Inventory.Batches (BatchID, BatchDate, BatchName, Price, Seller, Source, Active)
                                 SELECT * FROM BrickTracDB.dbo.Inventory_Batches;
                             SET IDENTITY_INSERT Inventory.Batches OFF;")

            'Import Inventory Locations
            DoSql(conn, "TRUNCATE TABLE Inventory.Condition_List; 
                             INSERT INTO Inventory.Condition_List SELECT * FROM BrickTracDB.dbo.Condition_List;")
            ' Locations, like Batches above, is emptied with DELETE because other tables hold
            ' foreign keys to it and SQL Server refuses TRUNCATE on a referenced table.
            ' Condition_List has no such keys, so TRUNCATE works there. IDENTITY_INSERT keeps the
            ' older LocationIDs, which the Inventories, Item_History and Location_Map rows copied
            ' later rely on.
            DoSql(conn, "SET IDENTITY_INSERT Inventory.Locations ON;
                             DELETE FROM Inventory.Locations;
                             INSERT INTO Inventory.Locations (LocationID, LocationName, LinkedToSet, LinkedToCopy, LinkedTOOrder, Cond, LongDescription, Source, Created, Deleted, Discount, Defaultable, LastAudit, State)
                                 SELECT * FROM BrickTracDB.dbo.Inventory_Locations;
                             SET IDENTITY_INSERT Inventory.Locations OFF;")

            'Import Bricklink Inventory
            DoSql(conn, "TRUNCATE TABLE Bricklink.Inventories;")
            ' Inventories is filled only after Locations and Color_List, since its LocationID and
            ' ColorID keys need those rows.
            DoSql(conn, "INSERT INTO Bricklink.Inventories SELECT * FROM BrickTracDB.dbo.Bricklink_Inventories;")

            'Import Rebrickable (requires Mapping Reqs)
            DoSql(conn, "INSERT INTO Rebrickable.Theme_List SELECT * from BrickTracDB.dbo.RB_Theme_List;")
            ' Only the five named columns are taken from Set_List, and Theme_List above must
            ' already hold every ThemeID they use.
            DoSql(conn, "INSERT INTO Rebrickable.Set_List SELECT SetNum, SetName, Release, ThemeID, Pieces FROM BrickTracDB.dbo.RB_Set_List;")

            'Import Selling
            DoSql(conn, "DELETE FROM Selling.Fees;
                             INSERT INTO Selling.Fees SELECT * FROM BrickTracDB.dbo.Selling_Fees;")
            ' IDENTITY_INSERT keeps the older ItemIDs that Inventory.Transactions.Item rows copied
            ' below reference. Only one table per session can have it ON, so each block turns it
            ' OFF again.
            DoSql(conn, "SET IDENTITY_INSERT Selling.Item_List ON;
                             INSERT INTO Selling.Item_List (ItemID, Item_Name, Vendor, Quantity, Price, Category, Active, Notes, Created)
	                             SELECT * FROM BrickTracDB.dbo.Item_List;
                             SET IDENTITY_INSERT Selling.Item_List OFF;")
            ' The four seeded strategy rows are removed, so the older strategies replace them
            ' rather than clash on (Strategy, Priority).
            DoSql(conn, "DELETE FROM Selling.Price_Strategies;
                             INSERT INTO Selling.Price_Strategies SELECT * FROM BrickTracDB.dbo.Price_Strategies;")
            DoSql(conn, "INSERT INTO Selling.Price_Strategy_Table SELECT * FROM BrickTracDB.dbo.Price_Strategy_Table;")
            DoSql(conn, "INSERT INTO Selling.Price_Overrides SELECT * FROM BrickTracDB.dbo.Bricklink_Price_Overrides")

            'Import BL Transactions
            DoSql(conn, "SET IDENTITY_INSERT Inventory.Transactions ON;
                             INSERT INTO Inventory.Transactions (TransID, TransDate, BatchID, OrderID, Category, Transactee, Amount, Item, Quantity, Description)
                                 SELECT * FROM BrickTracDB.dbo.Inventory_Transactions;
                             SET IDENTITY_INSERT Inventory.Transactions OFF;")

            'Import BL Item History
            progBar.Value += 1 : progBar.Refresh()
            ' Item_History quantities are summed by every reader, so the table is emptied first
            ' and older rows are not added on top of existing ones.
            DoSql(conn, "TRUNCATE TABLE Inventory.Item_History;")
            ' One-letter types S, P and M become SET, PART and MINIFIG. The LEFT JOIN with
            ' 'i.Number is not null' keeps only rows whose BLItemNum exists in Item_List under a
            ' type starting with the same letter, for example 'P' with a PART number. Rows dropped
            ' here show up later in the missing-items list.
            DoSql(conn, "INSERT INTO Inventory.Item_History
                             SELECT Timestamp, BatchID, LocationID, CASE WHEN h.ItemType='S' THEN 'SET' WHEN h.ItemType='P' THEN 'PART' WHEN h.ItemType='M' THEN 'MINIFIG' END AS ItemType, BLItemNum, BLColor, QtyFound
                             FROM BrickTracDB.dbo.Inventory_Item_History_BL h
                               LEFT JOIN Bricklink.Item_List i on h.BLItemNum=i.Number AND h.ItemType=left(i.ItemType,1)
                             WHERE i.Number is not null;")
            'Import Stickers found in Item History
            DoSql(conn, "INSERT INTO Inventory.Item_History
                            SELECT Timestamp, BatchID, h.LocationID, 'PART' AS ItemType, '970c' + format(BLColor,'00') ItemNum, c.ColorID BLColor, QtyFound
                            FROM BrickTracDB.dbo.Inventory_Item_History_BL h
                            JOIN Bricklink.Color_List c on c.ColorID = CASE h.ItemNum WHEN '970x021' THEN 5 WHEN '970x026' THEN 1 WHEN '970x192' THEN 88 WHEN '970x194' THEN 86 WHEN '970x199' THEN 85 END
                            WHERE h.ItemNum like '970%' and h.ItemNum not like '%pb%' and h.ItemNum not like '%pr%' and h.ItemNum <> '970c00';")

            'Import Location Maps
            DoSql(conn, "INSERT INTO Inventory.Location_Map
                             SELECT m.LocationID, m.LinkType, bi.Number, c.BricklinkColor
                             FROM BrickTracDB.dbo.Inventory_Location_Map m
                               JOIN BrickTracDB.dbo.RB_Item_List ri on m.LinkedTo=ri.ItemID
                               JOIN Bricklink.Item_List bi on bi.ItemType='PART' AND bi.Number=coalesce(ri.Bricklink,ri.ItemID)
                               JOIN bricktracDB.dbo.RB_Color_List c on iif(m.ColorID=-1,9999,m.ColorID)=c.ColorID
                             WHERE LinkType='I';")
            ' Category maps are rebuilt from where category items actually sit. Prevalence sums
            ' the quantities found per condition, location and Bricklink category. Only the
            ' location with the largest Prevalence for a condition and category gets a 'C' row,
            ' and ties keep all. A category with 40 pieces in location 3 and 12 in location 7 maps
            ' to location 3 alone. Set and order locations are skipped, ColorID 0 must exist in
            ' Color_List, and BLCatID is stored as text in LinkedTo.
            DoSql(conn, "INSERT INTO Inventory.Location_Map
                             SELECT LocationID, 'C' LinkType, BLCatID, 0 ColorID FROM (
                               SELECT *, max(Prevalence) OVER (PARTITION BY Cond, BLCatID) MaxPrev FROM (
                                 SELECT l.Cond, l.LocationID, l.LocationName, bc.CatID BLCatID, bc.CategoryName BLCatName, Count(1) NumRows, sum(ibl.Qty) Prevalence,
	                                 count(*) OVER (PARTITION BY l.Cond, l.LocationID) Occurrences, count(*) OVER (PARTITION BY l.Cond, bc.CatID) InLocs
                                 FROM BrickTracDB.dbo.Inventory_Location_Map m
                                   JOIN BrickTracDB.dbo.RB_Category_List c on m.LinkedTo=c.CatID
                                   JOIN BrickTracDB.dbo.Inventory_by_Location ibl on m.LinkedTo=ibl.PartCat AND m.LocationID=ibl.LocationID
                                   JOIN BrickTracDB.dbo.Inventory_Locations l on m.LocationID=l.LocationID
                                   LEFT JOIN Bricklink.Item_List bi on ibl.BLPartNum=bi.Number
                                   LEFT JOIN Bricklink.Category_List bc on bi.Category_ID=bc.CatID
                                 WHERE LinkType='C' AND l.LinkedToOrder is null and l.LinkedToSet is null
                                 GROUP BY l.Cond, l.LocationID, l.LocationName,  bc.CatID, bc.CategoryName) x) y
                             WHERE MaxPrev=Prevalence and BLCatID is not null;")

            'Get list of items that no longer exist
            Dim dtMiss As DataTable = GetTable(conn, "SELECT *, sum(Qty) OVER (PARTITION BY 'a') TotQty FROM (
                                                    SELECT l.LocationName, ri.ItemName, c.ColorName, max(coalesce(BatchID,0)) BatchID, l.LocationID, h.ItemType, h.ItemNum, h.ColorID, sum(QtyFound) Qty, 
	                                                    Coalesce(Sticker,'') Sticker, h.Cond
                                                    FROM BrickTracDB.dbo.Inventory_Item_History_BL h
                                                    JOIN Inventory.Locations l on h.LocationID=l.LocationID
                                                    JOIN BrickTracDB.dbo.RB_Color_List c on h.ColorID=c.ColorID
                                                    JOIN BrickTracDB.dbo.RB_Item_List ri on h.ItemNum=ri.ItemID
                                                    LEFT JOIN Bricklink.Item_List i on h.BLItemNum=i.Number AND h.ItemType=left(i.ItemType,1)
                                                    WHERE i.Number is null and h.ItemNum not in ('970x021','970x026','970x192','970x194','970x199')
                                                    GROUP BY l.LocationName, ri.ItemName, c.ColorName, l.LocationID, h.ItemType, h.ItemNum, h.ColorID, Coalesce(Sticker,''), h.Cond
                                                    HAVING sum(QtyFound)>0) x
                                                    ORDER BY ItemNum, Sticker, ColorID;")
            ' dtMiss holds older history items with no Bricklink match, leaving out the sticker
            ' IDs handled above. They are grouped by location, item, color, sticker and condition,
            ' and only positive net quantities are kept. The window over the constant 'a' puts the
            ' grand total TotQty on every row.
            Log($"{dtMiss.Rows.Count} distinct items that cannot be converted to BL IDs")

            If dtMiss.Rows.Count > 0 Then
                ' ShowDialog blocks until the form closes, so the statement below runs only
                ' afterwards.
                Dim mapParts As New Frm_MapParts
                mapParts.ShowDialog()

                'Import Shipping Address
                DoSql(conn, "ALTER TABLE Bricklink.Order_List ALTER COLUMN ShipAddress NVARCHAR(MAX)")
            End If

        End Using

    End Sub

End Module
