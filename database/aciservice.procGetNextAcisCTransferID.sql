-- Hands out the next transfer ID: output lNextAcisCTransferID.
UPDATE AcisCTransferVars SET NextAcisCTransferID = NextAcisCTransferID + 1 WHERE ID = 1;
SELECT NextAcisCTransferID - 1 AS lNextAcisCTransferID FROM AcisCTransferVars WHERE ID = 1;
