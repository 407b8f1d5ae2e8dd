-- CONFIG_HDR: marks template #C# as the template of virtual book #H#.
UPDATE CONF_BLOQ SET TemplateId = #C#, IsVirtualBook = 1 WHERE ID_BLOQ = #H#
