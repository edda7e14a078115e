-- The paging procedures that SqlPaging.StoredProcedureName offers. Table, field list, where, group
-- and order are SQL fragments spliced into the statement; page number, page size and the count pass
-- through sp_executesql as parameters. An empty @OrderBy orders by @PrimaryKeyField.
CREATE PROCEDURE sys_QuickSortPaging
    @Table NVARCHAR(4000),
    @PrimaryKeyField NVARCHAR(4000),
    @Field NVARCHAR(4000) = '*',
    @Where NVARCHAR(4000) = '',
    @GroupBy NVARCHAR(4000) = '',
    @OrderBy NVARCHAR(4000) = '',
    @PageNumber INT,
    @PageSize INT,
    @RecordCount INT OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Filter NVARCHAR(MAX) = CASE WHEN @Where = '' THEN '' ELSE N' WHERE ' + @Where END
    DECLARE @Group NVARCHAR(MAX) = CASE WHEN @GroupBy = '' THEN '' ELSE N' GROUP BY ' + @GroupBy END
    DECLARE @Order NVARCHAR(MAX) = N' ORDER BY ' + CASE WHEN @OrderBy = '' THEN @PrimaryKeyField ELSE @OrderBy END
    DECLARE @Skip INT = (@PageNumber - 1) * @PageSize
    DECLARE @Sql NVARCHAR(MAX) = N'SELECT @RecordCount = COUNT(*) FROM (SELECT 1 AS One FROM ' + @Table + @Filter + @Group + N') AS Matched'
    EXEC sp_executesql @Sql, N'@RecordCount INT OUTPUT', @RecordCount OUTPUT
    -- Skips the earlier pages by key: the keys of the first @Skip rows are left out.
    SET @Sql = N'SELECT TOP (@PageSize) ' + @Field + N' FROM ' + @Table + N' WHERE '
        + CASE WHEN @Where = '' THEN '' ELSE N'(' + @Where + N') AND ' END + @PrimaryKeyField
        + N' NOT IN (SELECT TOP (@Skip) ' + @PrimaryKeyField + N' FROM ' + @Table + @Filter + @Group + @Order + N')' + @Group + @Order
    EXEC sp_executesql @Sql, N'@Skip INT, @PageSize INT', @Skip, @PageSize
END
GO

CREATE PROCEDURE sys_SortDataPager
    @Table NVARCHAR(4000),
    @PrimaryKeyField NVARCHAR(4000),
    @Field NVARCHAR(4000) = '*',
    @Where NVARCHAR(4000) = '',
    @GroupBy NVARCHAR(4000) = '',
    @OrderBy NVARCHAR(4000) = '',
    @PageNumber INT,
    @PageSize INT,
    @RecordCount INT OUTPUT
AS
BEGIN
    SET NOCOUNT ON
    DECLARE @Filter NVARCHAR(MAX) = CASE WHEN @Where = '' THEN '' ELSE N' WHERE ' + @Where END
    DECLARE @Group NVARCHAR(MAX) = CASE WHEN @GroupBy = '' THEN '' ELSE N' GROUP BY ' + @GroupBy END
    DECLARE @Order NVARCHAR(MAX) = N' ORDER BY ' + CASE WHEN @OrderBy = '' THEN @PrimaryKeyField ELSE @OrderBy END
    DECLARE @Skip INT = (@PageNumber - 1) * @PageSize
    DECLARE @Sql NVARCHAR(MAX) = N'SELECT @RecordCount = COUNT(*) FROM (SELECT 1 AS One FROM ' + @Table + @Filter + @Group + N') AS Matched'
    EXEC sp_executesql @Sql, N'@RecordCount INT OUTPUT', @RecordCount OUTPUT
    -- Numbers the rows in order and keeps those of the page.
    SET @Sql = N'SELECT * FROM (SELECT ' + @Field + N', ROW_NUMBER() OVER (' + @Order + N') AS RowNumber FROM ' + @Table + @Filter + @Group
        + N') AS Numbered WHERE RowNumber > @Skip AND RowNumber <= @Skip + @PageSize ORDER BY RowNumber'
    EXEC sp_executesql @Sql, N'@Skip INT, @PageSize INT', @Skip, @PageSize
END
GO
