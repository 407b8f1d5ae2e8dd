-- Brings a Welravia database of this layout up to date: creates what is missing.
SET NOCOUNT ON
