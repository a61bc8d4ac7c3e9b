<html><head><title>Report</title></head><body><p>There is no data for this report.</p></body></html>
